' Imports commercial documents from XML invoice files: each file becomes a document whose header,
' customer and lines come from the XML, missing customers and articles are created from base
' records, and the document is inserted through the BaseXGCOApi objects. The file list lives in
' mDocToImport and every id-based call looks its file up there, so DocumentosParaImportar must be
' read first. A file's state is kept in its name: DocumentoEmProcessamento appends _PROC, which
' DocumentoParaImportar loads, DocumentoProcessado turns it into _BAK and
' DocumentoCancelarProcessamento restores it. ConnectionsOpen must precede DocumentoPreProcessar,
' whose mDocCom DocumentoImportar needs, and equivalence sets must be assigned before headers are
' read.
Imports System.IO
Imports System.Xml
Imports elveVo.BaseXGCOApi
Imports elveVo
Imports isiXGCOCore2017

Public Class DTDraroFen
    Implements IDataProvider

#Region "Constantes"

    ''' <summary>
    ''' Message templates for String.Format; the placeholders take values such as a code, an id, a
    ''' file name or a line number supplied where the message is built.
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
    Private Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"
    Private Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

    ''' <summary>
    ''' Fixed codes for a transfer document: source and destination warehouse, document type, series
    ''' and sector.
    ''' </summary>
    Private Const ParametrosArmazemOrigem As String = "001"
    Private Const ParametrosArmazemDestino As String = "002"
    Private Const ParametrosTransTipoDoc As String = "TRF"
    Private Const ParametrosTransSerie As Integer = 1
    Private Const ParametrosTransSector As String = "ANS"

#End Region

#Region "Propriedades"

    ''' <summary>
    ''' Stored in mExtraParam01, which CustFile_ValidarArtigos reads as the code of the base article
    ''' whose row is copied when an article from the file does not exist yet.
    ''' </summary>
    Public Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam01 = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in mExtraParam02, the code of the base customer whose row CustFile_ValidarTerceiro
    ''' copies and fills with the file's customer data when the customer code is unknown.
    ''' </summary>
    Public Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam02 = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in mExtraParam03, the warehouse written on product lines and on delivery service
    ''' lines built by CustFile_GetLines.
    ''' </summary>
    Public Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam03 = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in mExtraParam04, the article code used for service lines attached to a product and
    ''' for unattached service lines whose DisplayNumber is empty; it is not passed through
    ''' CustFile_ValidarArtigos.
    ''' </summary>
    Public Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam04 = value
        End Set
    End Property
    Public Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam05 = value
        End Set
    End Property
    Public Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam06 = value
        End Set
    End Property
    Public Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam07 = value
        End Set
    End Property
    Public Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam08 = value
        End Set
    End Property
    Public Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam09 = value
        End Set
    End Property
    Public Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam10 = value
        End Set
    End Property
    Public Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
        Get
        End Get
        Set(ByVal value As String)
            mExtraParam11 = value
        End Set
    End Property

    Private mBook As String
    ''' <summary>
    ''' Stored in mBook, which ConnectionsOpen hands to GcHlpDb as the source database name.
    ''' </summary>
    Public Property Book() As String Implements IDataProvider.Book
        Get
        End Get
        Set(ByVal value As String)
            mBook = value
        End Set
    End Property

    Private mDataSource As String
    ''' <summary>
    ''' mDataSource has two uses: DocumentosParaImportar scans it as the folder holding the XML
    ''' files, and ConnectionsOpen passes it to GcHlpDb as the source server.
    ''' </summary>
    Public Property DataSource() As String Implements IDataProvider.DataSource
        Get
        End Get
        Set(ByVal value As String)
            mDataSource = value
        End Set
    End Property

    Public ReadOnly Property DocumentosTodos() As DataTable Implements IDataProvider.DocumentosTodos
        Get

        End Get
    End Property

    Private mInitialCatalog As String
    ''' <summary>
    ''' mInitialCatalog is the wildcard pattern given to GetFiles when the folder is scanned;
    ''' matching files are further kept only if their name ends in XML.
    ''' </summary>
    Public Property InitialCatalog() As String Implements IDataProvider.InitialCatalog
        Get
        End Get
        Set(ByVal value As String)
            mInitialCatalog = value
        End Set
    End Property

    Private mPassword As String
    ''' <summary>
    ''' mPassword and mUser below are the source database credentials copied into GcHlpDb by
    ''' ConnectionsOpen.
    ''' </summary>
    Public Property Password() As String Implements IDataProvider.Password
        Get
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    Private mUser As String
    Public Property User() As String Implements IDataProvider.User
        Get
        End Get
        Set(ByVal value As String)
            mUser = value
        End Set
    End Property

    Private mXGCOPercWin As String
    ''' <summary>
    ''' mXGCOPercWin is the first argument of mApiXGCO.Inicializar in ApiInicializar.
    ''' </summary>
    Public Property XGCOPercWin() As String Implements IDataProvider.XGCOPercWin
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Private mXGCOPercLog As String
    ''' <summary>
    ''' mXGCOPercLog is both a folder for isiBatchImporter.TXT, set in ConnectionsOpen, and the
    ''' second argument of mApiXGCO.Inicializar.
    ''' </summary>
    Public Property XGCOPercLog() As String Implements IDataProvider.XGCOPercLog
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Private mXGCOEmpresa As String
    ''' <summary>
    ''' This and the login, password and alternate login/password properties below are passed in
    ''' this order to mApiXGCO.Inicializar.
    ''' </summary>
    Public Property XGCOEmpresa() As String Implements IDataProvider.XGCOEmpresa
        Get
        End Get
        Set(ByVal value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Private mXGCOLogin As String
    Public Property XGCOLogin() As String Implements IDataProvider.XGCOLogin
        Get
        End Get
        Set(ByVal value As String)
            mXGCOLogin = value
        End Set
    End Property

    Private mXGCOPassword As String
    Public Property XGCOPassword() As String Implements IDataProvider.XGCOPassword
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPassword = value
        End Set
    End Property

    Private mXGCOLoginAlt As String
    Public Property XGCOLoginAlt() As String Implements IDataProvider.XGCOLoginAlt
        Get
        End Get
        Set(ByVal value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Private mXGCOPasswordAlt As String
    Public Property XGCOPasswordAlt() As String Implements IDataProvider.XGCOPasswordAlt
        Get
        End Get
        Set(ByVal value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Private mBDServer As String
    ''' <summary>
    ''' mBDServer, mBDDataBase, mBDUser and mBDPassword form the main database settings that
    ''' ConnectionsOpen copies into GcHlpDb before the logger is built.
    ''' </summary>
    Public Property BDServer() As String Implements IDataProvider.BDServer
        Get
        End Get
        Set(ByVal value As String)
            mBDServer = value
        End Set
    End Property

    Private mBDDataBase As String
    Public Property BDDataBase() As String Implements IDataProvider.BDDataBase
        Get
        End Get
        Set(ByVal value As String)
            mBDDataBase = value
        End Set
    End Property

    Private mBDUser As String
    Public Property BDUser() As String Implements IDataProvider.BDUser
        Get
        End Get
        Set(ByVal value As String)
            mBDUser = value
        End Set
    End Property

    Private mBDPassword As String
    Public Property BDPassword() As String Implements IDataProvider.BDPassword
        Get
        End Get
        Set(ByVal value As String)
            mBDPassword = value
        End Set
    End Property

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
    ''' <summary>
    ''' Created once by ApiInicializar and reused on later opens; ApiFinalizar calls Terminar on it
    ''' but keeps the object.
    ''' </summary>
    Private mApiXGCO As elveVo.BaseXGCOApi
    ''' <summary>
    ''' Table of files found by DocumentosParaImportar; DocToImportFindById searches it by ID, and
    ''' DocumentoImportar writes the inserted document's key back into the matching row.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Equivalence sets filled by the DocumentosEquivalencias setter, searched by origin document
    ''' type in CustFile_GetHeader and emptied by ConnectionsClose.
    ''' </summary>
    Private mDocsEquival As New List(Of IsiDocComKeyPar)
    ''' <summary>
    ''' Replaced for every document by DocumentoPreProcessar; DocumentoImportar inserts through it,
    ''' DocumentoCancelarProcessamento deletes through it.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    Private mDocOriginal As Object
    ''' <summary>
    ''' Passed to mDocCom.InsertFromIsiDoc with each document, then cleared and disposed by
    ''' LibertarEstruturasEntreDocumentos when not Nothing.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    Private mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Built in ConnectionsOpen, so SysLog can be called only after the connections are opened.
    ''' </summary>
    Dim mSysLog As Logger = Nothing

    Public Property DocumentosEquivalencias() As String() Implements IDataProvider.DocumentosEquivalencias
        Get
        End Get
        Set(ByVal value As String())
            ' Each entry reads "origin;destination", origin as four comma fields
            ' type,series,sector,direction and destination as six fields
            ' type,series,sector,finalise,print,accounting. For example "FT,1,A,S;FA,2,B,S,N,S"
            ' maps type FT series 1 sector A direction S to type FA series 2 sector B, finalised,
            ' not printed, with accounting movements.
            Dim sConjuntos() As String
            Dim nContador As Integer = 0
            Dim doc As IsiDocComKeyPar = Nothing
            ' Each assignment replaces the previous sets; when an entry is malformed, the
            ' exception leaves the sets accepted before it in the list.
            mDocsEquival.Clear()

            sConjuntos = value
            For nContador = 0 To sConjuntos.Length - 1
                ' Empty entries are skipped, but nContador still counts them, so the index in an
                ' error message is the array position.
                If sConjuntos(nContador) <> "" Then
                    Dim sAuxDoc() As String = sConjuntos(nContador).Split(";")

                    ' Exactly one ';' is accepted; zero or more than one separator makes the set
                    ' invalid.
                    If sAuxDoc.Length <> 2 Then
                        Throw New Exception("Conjunto " & nContador.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    Dim sAuxDocOri() As String = sAuxDoc(0).Split(",")
                    Dim sAuxDocDst() As String = sAuxDoc(1).Split(",")

                    If sAuxDocOri.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & nContador.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If sAuxDocDst.Length <> 6 Then
                        Throw New Exception("Documento destino do Conjunto " & nContador.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    doc = New IsiDocComKeyPar

                    doc.Origem.TipoDocumento = sAuxDocOri(0).Trim.ToUpper
                    ' An empty series becomes 0; otherwise the trimmed text is converted to the
                    ' Serie type on assignment, so a non-numeric series fails there.
                    doc.Origem.Serie = IIf(sAuxDocOri(1).Trim = "", 0, sAuxDocOri(1).Trim)
                    doc.Origem.Sector = sAuxDocOri(2).Trim.ToUpper
                    doc.Origem.DirecaoMovimento = sAuxDocOri(3).ToUpper.Trim

                    doc.Destino.TipoDocumento = sAuxDocDst(0).Trim.ToUpper
                    doc.Destino.Serie = IIf(sAuxDocDst(1).Trim = "", 0, sAuxDocDst(1).Trim)
                    doc.Destino.Sector = sAuxDocDst(2).Trim.ToUpper
                    ' Only "S", in any case and with surrounding spaces, turns a flag on; any
                    ' other value leaves the flag as the new IsiDocComKeyPar set it.
                    If sAuxDocDst(3).Trim.ToUpper = "S" Then
                        doc.Destino.Finaliza = True
                    End If
                    If sAuxDocDst(4).Trim.ToUpper = "S" Then
                        doc.Destino.Imprime = True
                    End If
                    If sAuxDocDst(5).Trim.ToUpper = "S" Then
                        doc.Destino.GeraMovContabilisticos = True
                    End If

                    mDocsEquival.Add(doc)
                End If


            Next
        End Set
    End Property

    Public ReadOnly Property DocumentosParaImportar() As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Try
                Dim file As String
                Dim nIndice As Integer = 0, dvDocImp As DataView

                ' Each read rebuilds the list from nothing, so ids and the destination columns
                ' written by DocumentoImportar are lost on a rescan.
                mDocToImport = BuildDocumentsList()

                'linhas vindas de ficheiro de texto
                For Each file In My.Computer.FileSystem.GetFiles(mDataSource, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, mInitialCatalog)
                    ' The index advances for every file returned, before the XML filter, so with
                    ' files a.txt and b.xml the XML file gets ID "2".
                    nIndice += 1
                    ' Files renamed to name_PROC or name_BAK end in ROC or BAK and are therefore
                    ' left out of later scans.
                    If UCase(Right(file, 3)) = "XML" Then
                        mDocToImport.Rows.Add(nIndice.ToString, file)
                    End If
                Next

                dvDocImp = New DataView(mDocToImport)
                ' ToTable returns a new table in file-name order, which replaces mDocToImport; IDs
                ' keep the values given during the scan.
                dvDocImp.Sort = " FileName ASC"
                mDocToImport = dvDocImp.ToTable

                Return mDocToImport
            Catch ex As Exception
                ' On any failure, such as a missing folder, an empty list is kept and returned
                ' instead of the error.
                mDocToImport = BuildDocumentsList()
            End Try
            Return mDocToImport
        End Get
    End Property

    Public Function DocumentoEmProcessamento(ByVal id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim drDocToImp As DataRow = Nothing

        Try
            drDocToImp = DocToImportFindById(id)

            If Not IsNothing(drDocToImp) Then
                'Mudar nome ao ficheiro, para o identificar que está em processamento 
                Dim sBufferFileNameSplited() = Split(drDocToImp(1), IO.Path.DirectorySeparatorChar)
                My.Computer.FileSystem.RenameFile(drDocToImp("FileName"), sBufferFileNameSplited(UBound(sBufferFileNameSplited)) & "_PROC")
            Else
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As System.Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem = res.Mensagem & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    Public Function DocumentoParaImportar(ByVal id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim drDocToImp As DataRow = Nothing
        ' The document is returned even on failure; callers learn the outcome from doc.Res, set at
        ' the end from res.
        Dim doc As New IsiDocComercial

        Try
            drDocToImp = DocToImportFindById(id)
            If (IsNothing(drDocToImp)) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' Set before the header is read so that the equivalence error in CustFile_GetHeader
            ' can quote the id.
            doc.Header.ExternalId = id
            'criar a leitura do ficheiro
            Dim xmlProcFile As New XmlDocument()
            ' With no resolver, external resources such as DTDs referenced by the file are not
            ' fetched while loading.
            xmlProcFile.XmlResolver = Nothing
            ' The file is loaded under its _PROC name, so DocumentoEmProcessamento must have
            ' renamed it already; each later step runs only while res is still a success, so the
            ' first error stops the chain.
            If res.Tipo = Result.EnumResultType.Sucesso Then xmlProcFile.Load(drDocToImp("Filename") & "_PROC")

            'Cabecalho
            If res.Tipo = Result.EnumResultType.Sucesso Then res = CustFile_GetHeader(xmlProcFile, doc.Header)

            'se é um emprestimo
            If res.Tipo = Result.EnumResultType.Sucesso Then res = CustFile_ValidarTerceiro(xmlProcFile, doc.Header)

            'lista de linhas
            If res.Tipo = Result.EnumResultType.Sucesso Then res = CustFile_GetLines(xmlProcFile, doc)

            'se não leu linhas nem erros 
            If res.Tipo = Result.EnumResultType.Sucesso Then
                If doc.Lines.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    ' Reaching this point means the lookup succeeded, so drDocToImp is not Nothing
                    ' here.
                    res.Mensagem = String.Format(errNoValidLines, drDocToImp("FileName").ToString)
                End If
            End If

        Catch ex As System.Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
        ' Type, message and Erro are all copied so the caller sees the first failing step's
        ' result.
        doc.Res.Tipo = res.Tipo
        doc.Res.Mensagem = res.Mensagem
        doc.Res.Erro = res.Erro

        Return doc

    End Function

    Public Function DocumentoProcessado(ByVal id As String) As Result Implements IDataProvider.DocumentoProcessado

        Dim drDocToImp As DataRow = Nothing
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        'far o rename associado do ficheiro XML
        drDocToImp = DocToImportFindById(id)
        If Not IsNothing(drDocToImp) Then
            Dim sBufferFileNameSplited() = Split(drDocToImp(1), IO.Path.DirectorySeparatorChar)
            ' The _PROC file is renamed to name_BAK, which keeps it out of later scans; there is
            ' no Try here, so a rename failure raises to the caller.
            My.Computer.FileSystem.RenameFile(drDocToImp(1) & "_PROC", sBufferFileNameSplited(UBound(sBufferFileNameSplited)) & "_BAK")
        Else
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = String.Format(errDocIdInvalido, id)
        End If
        Return res
    End Function

    Public Sub DocumentoPreProcessar(ByVal doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar

        Try
            ' A fresh DocumentoComercial bound to mApiXGCO for each document; ApiInicializar must
            ' already have created mApiXGCO.
            mDocCom = New DocumentoComercial(mApiXGCO)

        Catch ex As System.Exception
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If (Not IsNothing(ex.InnerException)) Then
                doc.Res.Mensagem += vbNewLine & ex.InnerException.Message
            End If

        End Try

    End Sub

    Public Sub DocumentoImportar(ByVal isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar

        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        Try
            For Each ln As IsiDocComLine In isiDoc.Lines
                ' Description, price and discount read from the file are kept, while VAT rate and
                ' unit switch to the defaults, replacing the UseDefaultTaxaIva = False set in
                ' CustFile_GetLines.
                ln.UseDefaultDesconto = False
                ln.UseDefaultDescricao = False
                ln.UseDefaultPrecoUnitario = False

                ln.UseDefaultTaxaIva = True
                ln.UseDefaultUnidade = True
            Next

            If res.Tipo = Result.EnumResultType.Sucesso Then
                ' mDocCom comes from DocumentoPreProcessar, which must have run for this document.
                res = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)
            End If

            If res.Tipo = Result.EnumResultType.Sucesso Then
                Dim DrDocToImp As DataRow
                ' The header values after the insert give the destination type, series, number and
                ' year stored in the list row.
                DrDocToImp = DocToImportFindById(isiDoc.Header.ExternalId)
                DrDocToImp("DocDtTipo") = isiDoc.Header.TipoDocumento
                DrDocToImp("DocDtSerie") = isiDoc.Header.Serie.ToString
                DrDocToImp("DocDtNumero") = isiDoc.Header.NossoNoDocumento.ToString
                DrDocToImp("DocDtAno") = isiDoc.Header.Ano.ToString

            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "DocumentoImportar Erro: " + ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
        ' Only type and message are copied to isiDoc.Res.
        isiDoc.Res.Tipo = res.Tipo
        isiDoc.Res.Mensagem = res.Mensagem

    End Sub

    Public Sub DocumentoPosProcessar(ByVal isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            'Para processar libertar as estruturas de trabalho que foram alocadas durante o pre-processamento e importação
            res = Me.LibertarEstruturasEntreDocumentos()

        Catch ex As System.Exception
            isiDoc.Res.Tipo = Result.EnumResultType.Erro
            isiDoc.Res.Mensagem = ex.Message
            If (Not IsNothing(ex.InnerException)) Then
                isiDoc.Res.Mensagem += vbNewLine & ex.InnerException.Message
            End If

        End Try

    End Sub

    Public Function DocumentoCancelarProcessamento(ByVal isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim drDocToImp As DataRow = Nothing

        Try
            ' A non-zero number means a document was inserted, so it is deleted before the file is
            ' restored.
            If isiDoc.Header.NossoNoDocumento <> 0 Then
                With isiDoc.Header
                    res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            drDocToImp = DocToImportFindById(isiDoc.Header.ExternalId)

            If Not IsNothing(drDocToImp) Then
                Dim sBufferFileNameSplited() = Split(drDocToImp("FileName"), IO.Path.DirectorySeparatorChar)
                ' The _PROC suffix is removed, so the file matches the next scan and will be
                ' imported again; the rename runs even when the delete returned an error.
                My.Computer.FileSystem.RenameFile(drDocToImp("FileName") & "_PROC", sBufferFileNameSplited(UBound(sBufferFileNameSplited)))
            Else
                res.Tipo = Result.EnumResultType.Erro
                ' This message replaces any result of the delete above.
                res.Mensagem = String.Format(errDocIdInvalido, isiDoc.Header.ExternalId)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return res
    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        'abrir ligações para os dois mundos
        'Base de dados
        GcHlpDb.mDbServer = mBDServer
        ' These settings are written into GcHlpDb fields before the logger is created, because the
        ' logger's connection string is taken from GcHlpDb below.
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        ' The source server is mDataSource, the same value scanned as the file folder.
        GcHlpDb.mDbServerSource = mDataSource
        GcHlpDb.mDbDataBaseSource = mBook
        GcHlpDb.mDbUserIdSource = mUser
        GcHlpDb.mDbPasswordSource = mPassword

        ' A trailing backslash is added only when missing: "C:\Logs" and "C:\Logs\" both give
        ' C:\Logs\isiBatchImporter.TXT.
        GcHlpDb.mLogFile = IIf(Right(mXGCOPercLog, 1) = "\", mXGCOPercLog, mXGCOPercLog & "\") & "isiBatchImporter.TXT"
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "DraroFen", "Sistema")
        ' The Result of the API start-up is what the caller receives.
        Return ApiInicializar()

    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        If Not (IsNothing(mDocsEquival)) Then
            ' Equivalence sets have to be assigned again before the next run reads headers.
            mDocsEquival.Clear()
        End If
        ' ApiFinalizar calls Terminar on mApiXGCO, so ConnectionsOpen must have run first.
        Return ApiFinalizar()
    End Function

    Public Sub SysLog(ByVal texto As String, ByVal tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' mSysLog exists only after ConnectionsOpen.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#End Region

#Region "Funções Privadas"

    ''' <summary>
    ''' Cria a Data Table para a lista de documentos a importar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildDocumentsList() As DataTable

        ' ID and FileName are filled during the folder scan and the DocDt columns after a
        ' successful insert; the filter in DocToImportFindById uses ID.
        Dim table As New DataTable()
        'id do documento
        table.Columns.Add("ID", GetType(String))

        'nome do ficheiro
        table.Columns.Add("FileName", GetType(String))

        'Dados da externos
        table.Columns.Add("Terminal", GetType(String))
        table.Columns.Add("DataSync", GetType(String))
        table.Columns.Add("Terceiro", GetType(String))
        table.Columns.Add("TerceiroNome", GetType(String))
        'documento Original
        table.Columns.Add("DocOrTipo", GetType(String))
        table.Columns.Add("DocOrSerie", GetType(String))
        table.Columns.Add("DocOrNumero", GetType(String))
        table.Columns.Add("DocOrAno", GetType(String))
        'se estiver ok o ficheiro tera referencia do documento resultante
        '  Documento Destino isiXGCO
        table.Columns.Add("DocDtTipo", GetType(String))
        table.Columns.Add("DocDtSerie", GetType(String))
        table.Columns.Add("DocDtNumero", GetType(String))
        table.Columns.Add("DocDtAno", GetType(String))

        'estado internamente usado
        table.Columns.Add("Estado", GetType(Integer))

        Return table

    End Function
    Private Function DocComercialBuildHeader(ByVal isiDoc As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")


        Return res

    End Function

#Region "no ficheiro do cliente"
    ''' <summary>
    ''' Valida se o terceiro existe, se não for definido é necessária a definição do terceiro base na conta do utilizador
    ''' </summary>
    ''' <param name="docheader">Objecto com o documento</param>
    ''' <returns>Result</returns>
    ''' <remarks></remarks>
    Public Function CustFile_ValidarTerceiro(ByVal xmlProcFile As XmlDocument, ByVal docheader As IsiDocComHeader) As Result
        ' Looks up the customer by the code read from the file; an existing customer is used as
        ' is, otherwise a new one is built from the base customer in mExtraParam02.
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            Dim table As DataTable = Nothing
            Dim sCodigoTerc As String = docheader.Terceiro

            ' Single quotes in the code are doubled so the value stays one literal inside the
            ' query condition.
            table = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(sCodigoTerc, "'", "''") & "'")
            'verificar o resultado, se o terceiro nao existir ai temos que criar
            If table.Rows.Count = 0 Then
                'verificar o terceiro base para este processo
                table = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(mExtraParam02, "'", "''") & "'")

                If table.Rows.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem = "CustFile_ValidarTerceiro Erro: " & _
                        "Não foi possivel criar o Cliente <" & sCodigoTerc & ">. Não existe o Cliente Base <" & mExtraParam02 & ">."
                Else
                    ' The base customer's row is reused as the template, so any column not
                    ' overwritten below keeps the base customer's value.
                    Dim drTrc As DataRow = table.Rows(0)
                    Dim dtDadosTrc As DataTable = Nothing
                    ' The returned Result is not checked; the outcome is judged by the rows in
                    ' dtDadosTrc, which holds one row after a successful read.
                    CustFile_GetTerceiro(xmlProcFile, dtDadosTrc)

                    If dtDadosTrc.Rows.Count > 0 Then
                        Dim drdadosTrc As DataRow = dtDadosTrc.Rows(0)
                        ' Without a CompanyName element the Nome cell is DBNull, its ToString is
                        ' empty, and the name check below fails.
                        drTrc("NOME") = drdadosTrc("Nome")
                        drTrc("TELEF") = drdadosTrc("Telefone")
                        drTrc("MORADA") = drdadosTrc("Morada")
                        ' The tax number comes from the header, read by CustFile_GetHeader from
                        ' TaxNumberCustomer, not from the address block.
                        drTrc("NCONTRIB") = docheader.NumeroContribuinte
                        drTrc("LOCAL") = drdadosTrc("Localidade")
                        drTrc("CDPOSTAL") = drdadosTrc("CodPostal")
                        drTrc("PAIS") = drdadosTrc("Pais")
                        drTrc("CONTACTO") = drdadosTrc("Contacto")
                    Else
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_ValidarTerceiro Erro: " & _
                            "Não existem dados do Cliente no ficheiro de importação."
                    End If

                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        If drTrc("NOME").ToString.Length = 0 Then
                            res.Tipo = Result.EnumResultType.Erro
                            res.Mensagem = "CustFile_ValidarTerceiro Erro: " & _
                                "Nome do cliente não está definido no ficheiro de importação." & _
                                "Não foi possivel criar o Cliente <" & sCodigoTerc & ">."
                        End If
                    End If
                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        If drTrc("NCONTRIB").ToString.Length = 0 Then
                            res.Tipo = Result.EnumResultType.Erro
                            res.Mensagem = "CustFile_ValidarTerceiro Erro: " & _
                                "Nº Contribuinte do cliente não está definido no ficheiro de importação." & _
                                "Não foi possivel criar o Cliente <" & sCodigoTerc & ">."
                        End If
                    End If

                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        'obter ultimo valor número  de cliente
                        table = GcHlpDb.TerceirosUltimoNumero(True)
                        Dim nNumeroTrc As Integer = 0
                        ' The new number is the current maximum plus one: MAXIMO 120 gives 121,
                        ' while no row or a non-numeric value gives 1.
                        If table.Rows.Count > 0 Then Integer.TryParse(table.Rows(0).Item("MAXIMO").ToString, nNumeroTrc)
                        nNumeroTrc += 1
                        drTrc("Numero") = nNumeroTrc
                        drTrc("CODIGO") = docheader.Terceiro
                        'se Terceiro NAO existe -> Inserir cliente/Fornecedor
                        GcHlpDb.TerceirosInsereNovo(drTrc, True)
                    End If
                End If
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_ValidarTerceiro Erro: " & ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Valida se os artigos existe se não forem definidos temos que os criar,
    ''' Informação de: Descrição,Preços(4),Codigos de Barra
    ''' </summary>
    ''' <param name="sCodArt"></param>
    ''' <param name="sDesignacao"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CustFile_ValidarArtigos(ByVal sCodArt As String, ByVal sDesignacao As String) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            Dim table As DataTable = Nothing
            'Verificação existe logo não faz nada
            table = GcHlpDb.ArtigosGenericQuery("CODIGO='" & sCodArt.Trim.Replace("'", "''") & "'")
            'Se não existir
            If table.Rows.Count = 0 Then
                'obtem artigo base
                table = GcHlpDb.ArtigosGenericQuery("CODIGO='" & mExtraParam01.Trim.Replace("'", "''") & "'")
                If table.Rows.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem = "CustFile_ValidarArtigos Erro: " & _
                        "O artigo base <" & mExtraParam01 & ">. Não existe."
                Else
                    Dim drArt As DataRow = table.Rows(0)
                    ' se tem que criar ai obter o ultimo número de artigo e criar um novo
                    Dim vTable As DataTable = GcHlpDb.ArtigosUltimoNumero
                    Dim nNumArt As Integer = 0
                    If vTable.Rows.Count > 0 Then
                        ' The number is the maximum plus one, as for customers: MAXIMO 57 gives
                        ' 58, no value gives 1.
                        Integer.TryParse(vTable.Rows(0).Item("MAXIMO").ToString, nNumArt)
                    End If
                    nNumArt += 1
                    drArt("NUMERO") = nNumArt
                    drArt("CODIGO") = sCodArt.Trim
                    ' Names over 80 characters are cut to their first 80; the length test uses the
                    ' trimmed text and the cut the original.
                    If sDesignacao.Trim.Length > 80 Then
                        drArt("NOME") = sDesignacao.Substring(0, 80)
                    Else
                        drArt("NOME") = sDesignacao.Trim
                    End If

                    ' Like customers, new articles are inserted while the file is still being
                    ' read.
                    GcHlpDb.ArtigosInsereNovo(drArt)
                End If
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_ValidarArtigos Erro: " + ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res

    End Function

    Public Function CustFile_GetTerceiro(ByVal xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            ' A new table is always built, with one row once the reads succeed, so callers can
            ' check Rows.Count.
            table = New DataTable()
            table.Columns.Add("Contacto", GetType(String))
            table.Columns.Add("Telefone", GetType(String))
            table.Columns.Add("Morada", GetType(String))
            table.Columns.Add("Localidade", GetType(String))
            table.Columns.Add("CodPostal", GetType(String))
            table.Columns.Add("Pais", GetType(String))
            table.Columns.Add("Nome", GetType(String))

            Dim xmlNode As XmlNode

            Dim DrRow As DataRow
            DrRow = table.NewRow

            'Contacto
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FirstName")
            If Not (IsNothing(xmlNode)) Then
                DrRow("Contacto") = xmlNode.InnerText
            End If
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FamilyName")
            If Not (IsNothing(xmlNode)) Then
                ' The contact is first name, a space and family name.
                DrRow("Contacto") = DrRow("Contacto") & " " & xmlNode.InnerText
            End If

            'Tel
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumber")
            If Not (IsNothing(xmlNode)) Then
                ' The number is written first with a leading space and the prefix then put in
                ' front, so prefix "+351" and number "912" give "+351  912".
                DrRow("Telefone") = DrRow("Telefone") & " " & xmlNode.InnerText
            End If
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumberPrefix")
            If Not (IsNothing(xmlNode)) Then
                DrRow("Telefone") = xmlNode.InnerText & " " & DrRow("Telefone")
            End If

            'morada
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not (IsNothing(xmlNode)) Then
                ' The street followed by a space and the house number, as in CustFile_GetHeader's
                ' unloading address.
                DrRow("Morada") = xmlNode.InnerText
            End If
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not (IsNothing(xmlNode)) Then
                DrRow("Morada") = DrRow("Morada") & " " & xmlNode.InnerText
            End If
            'local
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not (IsNothing(xmlNode)) Then
                DrRow("Localidade") = xmlNode.InnerText
            End If
            'codigo postal
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not (IsNothing(xmlNode)) Then
                DrRow("CodPostal") = xmlNode.InnerText
            End If
            'pais
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not (IsNothing(xmlNode)) Then
                DrRow("Pais") = xmlNode.InnerText
            End If

            'Nome
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/CompanyName")
            If Not (IsNothing(xmlNode)) Then
                DrRow("Nome") = xmlNode.InnerText
            End If

            table.Rows.Add(DrRow)

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetTerceiro Erro: " & ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res

    End Function

    Public Function CustFile_GetLines(ByVal xmlProcFile As XmlDocument, ByVal d As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim table As New DataTable
        Dim nLineCount As Integer = 0
        Dim lin As IsiDocComLine = Nothing
        Dim valida As Result = New Result(Result.EnumResultType.Sucesso, "")

        Try

            ' Flattens the XML into rows first; lines are built only if that succeeded.
            res = CustFile_ProcessaXml(xmlProcFile, table)

            If res.Tipo = Result.EnumResultType.Sucesso Then
                Dim drF() As DataRow, drR As DataRow
                'produtos
                drF = table.Select("type='product'")
                For Each drR In drF

                    ' DisplayNumber is the article code and ItemKind its description; unknown
                    ' codes are created from the base article before the line is built.
                    valida = CustFile_ValidarArtigos(drR("DisplayNumber"), drR("ItemKind"))
                    If valida.Tipo = Result.EnumResultType.Sucesso Then
                        nLineCount += 1
                        lin = New IsiDocComLine

                        'linhas de produto
                        lin.Armazem = mExtraParam03
                        lin.Artigo = drR("DisplayNumber")
                        lin.Descricao = drR("ItemKind")
                        lin.UseDefaultDescricao = False
                        lin.Estado = EstadoLinha.Estado1
                        lin.NumeroDaLinha = nLineCount
                        lin.NumeroOriginal = nLineCount

                        ' The unit price is net of tax: gross 12.50 with tax 2.50 gives 10.
                        lin.PrecoUnitario = Math.Abs(drR("PrGross")) - Math.Abs(drR("PrTaxVal"))

                        lin.UseDefaultPrecoUnitario = False
                        lin.Quantidade = 1
                        lin.UseDefaultDesconto = False
                        ' The rate is a fraction in the file: 0.23 becomes 23; a null rate gives
                        ' 0.
                        lin.TaxaIva = GcHlpDb.NotNull(drR("PrTaxRate"), 0) * 100
                        lin.UseDefaultTaxaIva = False
                        lin.TipoDeLinha = elveVo.IsiDocComLine.TipoDeLinhas.Artigo
                        lin.UseDefaultUnidade = True
                        lin.LinhaDeContagem = nLineCount

                        d.Lines.Add(lin)

                        'criar linhas para os serviços (portes de envio)
                        Dim dr_Service() As DataRow, drS As DataRow
                        ' Services whose idSource equals this product's id are its attached
                        ' charges, such as shipping, and follow the product line.
                        dr_Service = table.Select("type='service' AND idSource='" & drR("id") & "'")
                        For Each drS In dr_Service
                            nLineCount += 1
                            lin = New IsiDocComLine
                            lin.Armazem = ""
                            ' Attached services always use the article in mExtraParam04 with no
                            ' warehouse, whatever code the XML gives.
                            lin.Artigo = mExtraParam04
                            lin.Descricao = drS("ItemKind")
                            lin.UseDefaultDescricao = False
                            lin.Estado = EstadoLinha.Estado1
                            lin.NumeroDaLinha = nLineCount
                            lin.NumeroOriginal = nLineCount
                            lin.PrecoUnitario = Math.Abs(drS("PrGross")) - Math.Abs(drS("PrTaxVal"))
                            lin.UseDefaultPrecoUnitario = False
                            lin.Quantidade = 1
                            lin.UseDefaultDesconto = False
                            lin.TaxaIva = GcHlpDb.NotNull(drS("PrTaxRate"), 0) * 100
                            lin.UseDefaultTaxaIva = False
                            lin.TipoDeLinha = elveVo.IsiDocComLine.TipoDeLinhas.Artigo
                            lin.UseDefaultUnidade = True
                            lin.LinhaDeContagem = nLineCount
                            d.Lines.Add(lin)
                        Next
                        'adicinar as linhas de texto
                        CustFile_PlainText(nLineCount, d, drR("PlainText"))
                    Else
                        ' A failed article marks the whole result as an error, but the loop
                        ' continues with the other products.
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_GetLines Erro: " & _
                            "Artigos inválidos."

                    End If


                    'tera que sempre incluir uma linha em branco
                    CustFile_LinhaEmBranco(nLineCount, d)

                Next

                'linha intruções de carga
                Dim strPostalAddress As String = String.Empty
                Dim drFSrv() As DataRow, drSrv As DataRow
                ' Services without idSource are not tied to a product and are handled after all
                ' products.
                drFSrv = table.Select("type='service' AND idSource= ''")
                For Each drSrv In drFSrv
                    strPostalAddress = GcHlpDb.NotNull(drSrv("DisplayNumber"), "")
                    ' An empty DisplayNumber falls back to mExtraParam04 without validation; any
                    ' other code is validated and created if missing.
                    If strPostalAddress = "" Then
                        strPostalAddress = mExtraParam04
                        valida.Tipo = Result.EnumResultType.Sucesso
                    Else
                        valida = CustFile_ValidarArtigos(strPostalAddress, drSrv("ItemKind"))
                    End If
                    If valida.Tipo = Result.EnumResultType.Sucesso Then
                        nLineCount += 1
                        lin = New IsiDocComLine
                        lin.Armazem = mExtraParam03
                        lin.Artigo = strPostalAddress
                        lin.Descricao = drSrv("ItemKind")
                        ' Only when the file references a source document are reason and notes
                        ' taken from the service's ItemName; with several such services the last
                        ' one wins.
                        If Not (d.Header.DocReference Is Nothing) And
                            d.Header.DocReference <> "" Then
                            d.Header.Reason = drSrv("ItemName").ToString
                            d.Header.Observacoes = drSrv("ItemName").ToString
                        End If
                        lin.UseDefaultDescricao = False
                        lin.Estado = EstadoLinha.Estado1
                        lin.PrecoUnitario = Math.Abs(drSrv("PrGross")) - Math.Abs(drSrv("PrTaxVal"))
                        lin.UseDefaultPrecoUnitario = False
                        lin.Quantidade = 1
                        lin.TaxaIva = GcHlpDb.NotNull(drSrv("PrTaxRate"), 0) * 100
                        lin.UseDefaultTaxaIva = False
                        ' A negative gross marks the line as Extra, while the price stays
                        ' positive: gross -5.50 with tax -0.50 gives price 5 on an Extra line.
                        If drSrv("PrGross") >= 0 Then
                            lin.TipoDeLinha = elveVo.IsiDocComLine.TipoDeLinhas.Artigo
                        Else
                            lin.TipoDeLinha = elveVo.IsiDocComLine.TipoDeLinhas.Extra
                        End If
                        lin.UseDefaultUnidade = True
                        lin.NumeroDaLinha = nLineCount
                        lin.NumeroOriginal = nLineCount
                        lin.LinhaDeContagem = nLineCount
                        d.Lines.Add(lin)
                    Else
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_GetLines Erro: " & _
                            "Artigos inválidos."
                    End If
                Next

                CustFile_LinhaEmBranco(nLineCount, d)

                Dim drFTextC() As DataRow, drTxtC As DataRow
                ' Cancellation text rows come from ProcessaXml with empty idSource and non-empty
                ' text; each becomes a line without article, price or warehouse, quantity 0.
                drFTextC = table.Select("type='TextCancelation' AND idSource= ''")
                For Each drTxtC In drFTextC
                    strPostalAddress = ""

                    nLineCount += 1
                    lin = New IsiDocComLine
                    lin.Armazem = ""
                    lin.Artigo = strPostalAddress
                    lin.Descricao = drTxtC("PlainText")
                    lin.UseDefaultDescricao = False
                    lin.Estado = EstadoLinha.Estado1
                    lin.UseDefaultPrecoUnitario = False
                    lin.Quantidade = 0
                    lin.UseDefaultTaxaIva = False
                    lin.TipoDeLinha = elveVo.IsiDocComLine.TipoDeLinhas.Artigo
                    lin.UseDefaultUnidade = True
                    lin.NumeroDaLinha = nLineCount
                    lin.NumeroOriginal = nLineCount
                    lin.LinhaDeContagem = nLineCount
                    d.Lines.Add(lin)
                Next

                Dim drF3() As DataRow, dr3 As DataRow
                drF3 = table.Select("type='discount'")
                For Each dr3 In drF3
                    nLineCount += 1
                    lin = New IsiDocComLine
                    lin.Armazem = ""
                    lin.Artigo = ""
                    ' Subtraction binds tighter than &, so gross -11.5 and tax -1.5 with kind
                    ' "Voucher" give "Voucher ( -10 )"; the line itself carries price 0 and rate
                    ' 0.
                    lin.Descricao = dr3("ItemKind") & " ( -" & Math.Abs(dr3("PrGross")) - Math.Abs(dr3("PrTaxVal")) & " )"
                    lin.UseDefaultDescricao = False
                    lin.Estado = EstadoLinha.Estado1
                    lin.PrecoUnitario = 0
                    lin.UseDefaultPrecoUnitario = False
                    lin.Quantidade = 1
                    lin.TaxaIva = 0
                    lin.UseDefaultTaxaIva = False
                    lin.TipoDeLinha = elveVo.IsiDocComLine.TipoDeLinhas.Artigo
                    lin.UseDefaultUnidade = True
                    lin.NumeroDaLinha = nLineCount
                    lin.NumeroOriginal = nLineCount
                    lin.LinhaDeContagem = nLineCount
                    d.Lines.Add(lin)
                    'Abatimento
                    d.Header.Abatimentos = d.Header.Abatimentos + Math.Abs(dr3("PrGross"))
                Next

            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    Private Sub CustFile_LinhaEmBranco(ByRef lnContagem As Integer,
                                       ByVal d As IsiDocComercial)
        Dim lin As IsiDocComLine = Nothing

        ' The counter is ByRef, so the caller's numbering moves on past this line.
        lnContagem += 1
        lin = New IsiDocComLine
        lin.NumeroDaLinha = lnContagem
        lin.NumeroOriginal = lnContagem
        lin.LinhaDeContagem = lnContagem
        ' The blank line has only its numbers set, with no article, description or price.
        d.Lines.Add(lin)
    End Sub
    Private Sub CustFile_PlainText(ByRef lnContagem As Integer,
                                   ByVal d As IsiDocComercial,
                                   ByVal text As String)
        Dim lin As IsiDocComLine = Nothing

        Try
            Dim split As String()
            Dim delimitador(0) As String
            delimitador(0) = "|"
            ' Empty pieces are dropped, so the trailing '|' left by ProcessaXml does not produce
            ' an extra line.
            split = text.Split(delimitador, StringSplitOptions.RemoveEmptyEntries)

            ' Text lines appear only when there are at least two pieces: "Size: M|Colour: red|"
            ' adds a blank line, two text lines and the closing blank line, four in all, while
            ' "Size: M|" adds only the closing blank line.
            If split.Length > 1 Then
                CustFile_LinhaEmBranco(lnContagem, d)

                For i As Integer = 0 To split.Length - 1
                    lnContagem += 1

                    lin = New IsiDocComLine

                    lin.Descricao = split(i)
                    lin.NumeroDaLinha = lnContagem
                    lin.NumeroOriginal = lnContagem
                    lin.LinhaDeContagem = lnContagem
                    d.Lines.Add(lin)
                Next
            End If

            ' The closing blank line is added for every product, with or without text.
            CustFile_LinhaEmBranco(lnContagem, d)

        Catch ex As Exception

        End Try
    End Sub
    Private Function CustFile_ProcessaXml(ByVal xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        Dim xmlNodes As XmlNodeList
        Dim xmlNode As XmlNode
        Dim xmlNode2 As XmlNode
        Dim xmlNode3 As XmlNode
        Dim xmlNodeCh As XmlNode
        Dim count As New Integer

        Try

            ' The table is caller-owned and receives the columns here, so it must arrive without
            ' them; the Double columns stay DBNull for prices the XML lacks.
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

            'linhas


            xmlNodes = xmlProcFile.SelectNodes("//Invoice/Item")
            For Each xmlNode In xmlNodes
                Dim DrRow As DataRow = table.NewRow()
                ' Defaults of "" let the idSource = '' filters select items that carry no idSource
                ' attribute.
                DrRow("id") = "" 'o valor associado por quem envia, ursado como chave
                DrRow("idSource") = ""
                DrRow("PlainText") = ""

                For Each xmlNode2 In xmlNode.ChildNodes

                    If xmlNode2.Name = "ItemData" Then
                        'buscar o tipo de linha
                        For Each xmlAtributo As XmlAttribute In xmlNode2.Attributes
                            ' Only idSource, id and type attributes are read; others are ignored.
                            ' If an item holds several ItemData elements, later values overwrite
                            ' earlier ones.
                            Select Case xmlAtributo.Name
                                Case "idSource"
                                    DrRow("idSource") = xmlNode2.Attributes("idSource").Value
                                Case "id"
                                    DrRow("id") = xmlNode2.Attributes("id").Value
                                Case "type"
                                    DrRow("type") = xmlNode2.Attributes("type").Value
                                Case Else
                                    'terminou 
                            End Select
                        Next

                        For Each xmlNode3 In xmlNode2.ChildNodes
                            Select Case xmlNode3.Name
                                Case "ItemKind"
                                    DrRow("ItemKind") = xmlNode3.InnerText
                                Case "ItemName"
                                    DrRow("ItemName") = xmlNode3.InnerText
                                Case "Pricing"
                                    'precos
                                    For Each xmlNodeCh In xmlNode3.ChildNodes
                                        Select Case xmlNodeCh.Name
                                            Case "PriceNet"
                                                ' Dots become commas before parsing under the
                                                ' current culture, so "12.50" is read as "12,50",
                                                ' which gives 12.5 where the decimal separator is a
                                                ' comma. A parse failure ends the whole read with an
                                                ' error.
                                                DrRow("PrNet") = Double.Parse(xmlNodeCh.InnerText.Replace(".", ","))
                                            Case "PriceGross"
                                                DrRow("PrGross") = Double.Parse(xmlNodeCh.InnerText.Replace(".", ","))
                                            Case "TaxValue"
                                                DrRow("PrTaxVal") = Double.Parse(xmlNodeCh.InnerText.Replace(".", ","))
                                            Case "TaxRate"
                                                DrRow("PrTaxRate") = Double.Parse(xmlNodeCh.InnerText.Replace(".", ","))
                                        End Select
                                    Next
                                Case "DisplayNumber"
                                    DrRow("DisplayNumber") = xmlNode3.InnerText
                                Case "Property"
                                    For Each xmlNodeCh In xmlNode3.ChildNodes
                                        Select Case xmlNodeCh.Name
                                            Case "Name"
                                                ' Each Name/Value pair is appended as "Name:
                                                ' Value|", so Size and M become "Size: M|" and
                                                ' several pairs run together for CustFile_PlainText
                                                ' to split.
                                                DrRow("PlainText") = DrRow("PlainText") & xmlNodeCh.InnerText
                                            Case "Value"
                                                DrRow("PlainText") = DrRow("PlainText") & ": " & xmlNodeCh.InnerText & "|"
                                        End Select
                                    Next
                            End Select
                        Next

                    End If

                Next

                ' Seq numbers rows in the order they are added, items first and cancellation texts
                ' after.
                count += 1
                DrRow("Seq") = count
                table.Rows.Add(DrRow)
            Next

            'Texto de corte
            xmlNodes = xmlProcFile.SelectNodes("//Invoice/TextCancelation")
            For Each xmlNode In xmlNodes
                Dim DrRow As DataRow = table.NewRow()
                DrRow("id") = "" 'o valor associado por quem envia, ursado como chave
                DrRow("idSource") = ""
                DrRow("PlainText") = ""
                DrRow("type") = "TextCancelation"

                For Each xmlNode2 In xmlNode.ChildNodes
                    If xmlNode2.Name = "Plain" Then
                        DrRow("PlainText") = xmlNode2.InnerText
                    End If
                Next

                ' Cancellation elements without a Plain child or with empty text are skipped and
                ' do not advance Seq.
                If DrRow("PlainText") <> "" Then
                    count += 1
                    DrRow("Seq") = count
                    table.Rows.Add(DrRow)
                End If

            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_ProcessaXml Erro: " & ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return res
    End Function

    Public Function CustFile_GetHeader(ByVal xmlProcFile As XmlDocument, ByVal dh As IsiDocComHeader) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            Dim xmlNode As XmlNode

            ' Every field below is optional in the XML; a missing element leaves its header value
            ' as it was.
            dh.Origem = NextOrigemDocumento.Ficheiro

            'obter NIF Terceiro
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/TaxNumberCustomer/TaxNumber")
            If Not (IsNothing(xmlNode)) Then
                dh.NumeroContribuinte = xmlNode.InnerText
                ' The ": " separator is removed anywhere in the text, so ": 123456789" becomes
                ' "123456789".
                dh.NumeroContribuinte = dh.NumeroContribuinte.Replace(": ", "")
            End If

            'codigo interno do  terceiro
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/CustomerNumber/CustomerNumberValue")
            If Not (IsNothing(xmlNode)) Then
                dh.Terceiro = xmlNode.InnerText
            End If

            'modo de pagamento do terceiro
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/PaymentMethod/PaymentMethodId")
            If Not (IsNothing(xmlNode)) Then
                dh.ModoDePagamento = xmlNode.InnerText
            End If

            'obter Data Inicial
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/DateInvoice/Date")
            If Not (IsNothing(xmlNode)) Then
                ' CDate parses under the current culture; the date is stored as text in dd-MM-yyyy
                ' and reused for loading and unloading dates.
                Dim auxdt As DateTime = CDate(xmlNode.InnerText)
                dh.Data = Format(auxdt, "dd-MM-yyyy")
                dh.DataCarga = dh.Data
                dh.DataDescarga = dh.Data

            End If

            '**--- verificar se existe este documento no XGCO
            'obter processo - nNúmero do Documento exporentao
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumber/InvoiceNumberValue")
            If Not (IsNothing(xmlNode)) Then
                dh.Processo = xmlNode.InnerText
            End If

            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumberSource/InvoiceNumberSourceValue")
            If Not (IsNothing(xmlNode)) Then
                dh.DocReference = xmlNode.InnerText
                ' When a document whose PROCESSO equals the source number exists, the reference
                ' becomes its key followed by the original value, e.g. "FT-1-25-2024  Origem:
                ' 1001"; otherwise the raw value stays.
                If dh.DocReference <> "" Then
                    Dim dt As DataTable = GcHlpDb.DocGcCabGenericQuery("PROCESSO='" & dh.DocReference.Replace("'", "''") & "'", "")
                    If dt.Rows.Count > 0 Then
                        Dim dr As DataRow = dt.Rows(0)
                        dh.DocReference = dr("TPDOC").ToString & "-" & dr("SERIE").ToString & "-" & dr("NNUMDOC").ToString & "-" & dr("ANO").ToString & "  Origem: " & dh.DocReference
                    End If

                End If
            End If

            '<--Buscar a razão de uma encomenda
            dh.Reason = "  "
            'obter local Descarga(Pais)
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")

            If Not (IsNothing(xmlNode)) Then
                dh.PaisDescarga = xmlNode.InnerText
            End If

            'obter local Descarga(morada)
            Dim ruaCarga As String = String.Empty

            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")

            If Not (IsNothing(xmlNode)) Then
                ruaCarga = xmlNode.InnerText
            End If
            Dim numPortaCarga As String = String.Empty
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not (IsNothing(xmlNode)) Then
                numPortaCarga = xmlNode.InnerText
            End If
            dh.MoradaDescarga = ruaCarga & " " & numPortaCarga

            'obter local Descarga(CodigoPostal)
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not (IsNothing(xmlNode)) Then
                dh.CodigoPostalDescarga = xmlNode.InnerText
            End If

            'obter local Descarga(Localidade)
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not (IsNothing(xmlNode)) Then
                dh.LocalDescarga = xmlNode.InnerText
            End If

            Dim TipoDoc As String = String.Empty
            xmlNode = xmlProcFile.SelectSingleNode("//Invoice/Meta/DocumentType")
            If Not (IsNothing(xmlNode)) Then
                TipoDoc = xmlNode.InnerText
            End If

            dh.DataCarga = dh.Data
            ' The load time is 30 minutes from now, in HH:mm: at 14:45 it becomes "15:15".
            dh.HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")

            dh.TipoPreco = 6
            dh.Moeda = "EUR"
            dh.IVAIncluido = 0
            dh.SaidaDeStock = True
            ' "S" is a placeholder, replaced by the origin direction of the matching equivalence
            ' below.
            dh.TipoMovimento = "S"

            Dim found As IsiDocComKeyPar = Nothing

            'fornecer o documento com o qual sera associado
            found = mDocsEquival.Find(Function(x As IsiDocComKeyPar) x.Origem.TipoDocumento.ToUpper = TipoDoc.ToUpper)
            If IsNothing(found) Then
                'não foram definidos documentos de equivalencia
                'não processa
                res.Tipo = Result.EnumResultType.Erro
                ' Without a matching set the document is refused, which stops
                ' DocumentoParaImportar before customer validation and line reading.
                res.Mensagem = String.Format(errNoEqvParaDoc, dh.ExternalId)
            Else
                dh.NumeracaoExterna = False
                dh.TipoDocumento = found.Destino.TipoDocumento
                dh.Serie = found.Destino.Serie
                dh.Sector = found.Destino.Sector
                dh.Finaliza = found.Destino.Finaliza
                dh.TipoMovimento = found.Origem.DirecaoMovimento
                dh.GeraMovContabilistico = found.Destino.GeraMovContabilisticos
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetHeader Erro: " & ex.Message
            If Not (IsNothing(ex.InnerException)) Then
                res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return res
    End Function

#End Region

#End Region

#Region "Funções de Apoio"

    ''' <summary>
    ''' Retorna um caminho, ficheiro ou destino
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DocToImportFindById(ByVal id As String) As DataRow
        Dim strSelect As String
        Dim DrFound() As DataRow
        Dim DrReturned As DataRow = Nothing

        ' The id is placed inside quotes; the filter names Id while the column is ID, and
        ' DataTable matches column names regardless of case.
        strSelect = "Id ='" & id & "'"
        DrFound = mDocToImport.Select(strSelect)
        ' Only the first match is returned; no match gives Nothing, which callers turn into the
        ' invalid-id message.
        For I As Integer = 0 To DrFound.GetUpperBound(0)
            DrReturned = DrFound(I)
            Exit For
        Next I

        Return DrReturned
    End Function

#End Region

#Region "Abstratas"

    ''' <summary>
    ''' Prepara e liga a Base da Dados
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ApiInicializar() As Result
        ' Created on the first open only; later opens reuse the same object, after ApiFinalizar
        ' has called Terminar on it.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
        End If
        ' The version is set on every open, before Inicializar.
        mApiXGCO.VersaoGestaoEmpresarial = VersoesGestaoEmpresarial.Vs90

        ' Its Result is returned unchanged to ConnectionsOpen's caller.
        Return mApiXGCO.Inicializar(mXGCOPercWin,
                                    mXGCOPercLog,
                                    mXGCOEmpresa,
                                    mXGCOLogin,
                                    mXGCOPassword,
                                    mXGCOLoginAlt,
                                    mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Fecha a Ligação à Base da Dados
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ApiFinalizar() As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        ' Exceptions from Terminar are not caught here; when it returns, success is reported.
        mApiXGCO.Terminar()

        Return res
    End Function

    ''' <summary>
    ''' Liberta estruturas dos documentos a processar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        'libertar documento local por linguagem GcpBE
        If Not (IsNothing(mDocOriginal)) Then
            ' The original document is released through mDocCom, so DocumentoPreProcessar must
            ' have created it.
            mDocCom.Release(mDocOriginal)
        End If
        If Not (IsNothing(mDocOriginalCpLiv)) Then
            mDocOriginalCpLiv.Clear()
            ' Both tables are cleared and disposed; the fields still reference the disposed
            ' objects afterwards.
            mDocOriginalCpLiv.Dispose()
        End If
        If Not (IsNothing(mDocOriginalLines)) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
        End If

        Return res

    End Function

    ''' <summary>
    ''' Liberta estruturas dos documentos a processar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LibertarEstruturasEntreExecucoes() As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        Return res
    End Function

#End Region

End Class
