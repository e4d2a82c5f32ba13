' Imports a spreadsheet of purchase lines as one commercial document through the XGCO API,
' following the calls of the IDataProvider host. ConnectionsOpen must run first: it sets the
' shared GcHlpDb connection fields, creates the logger and initializes mApiXGCO, which the lookups
' in CustFile_GetLines and the DocumentoComercial built in DocumentoPreProcessar depend on.
' DocumentosParaImportar builds a one-row list whose file is DataSource, and DocumentoParaImportar
' finds that row by id and turns the file rows into document lines. DocumentoImportar then fills
' the header from the extra parameters and inserts the document. DocumentoPosProcessar or
' DocumentoCancelarProcessamento release the original document, the latter also deleting a
' numbered document, and ConnectionsClose ends the API session.
Imports System.IO
Imports elveVo
Imports isiXGCOCore2017
Imports isiXGCOCore2017.Result

''' <summary>
''' Provider for the host importer; all configuration arrives through the properties below before
''' ConnectionsOpen is called, and state such as mDocCom and mDocToImport is kept between the
''' per-document calls.
''' </summary>
Public Class DTRSTaltevikCompras
    Implements IDataProvider

    ''' <summary>
    ''' Sheet or book name passed to XclDataReader.ReadDataFile when the lines file is read.
    ''' </summary>
    Dim mBook As String
    ''' <summary>
    ''' Full path of the spreadsheet to import; it becomes the FileName of the only row listed by
    ''' DocumentosParaImportar.
    ''' </summary>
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

    ''' <summary>
    ''' Roles as the code uses them: 01 own article code column, 02 supplier reference column, 03
    ''' quantity column, 04 price column, 05 discount column, 06 to 08 destination type, series and
    ''' sector, 09 supplier (Terceiro), 10 document number or "&lt;NOVO&gt;", 11 warehouse.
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
    ''' Created once in ApiInicializar and shared with every DocumentoComercial built in
    ''' DocumentoPreProcessar.
    ''' </summary>
    Dim mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt each time DocumentosParaImportar is read; DocToImportFindById searches it, so until
    ''' that property has been read a lookup by id throws and the callers report an error.
    ''' </summary>
    Dim mDocToImport As DataTable

    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter and searched by CustFile_Equivalencia.
    ''' </summary>
    Dim mDocsEquival As New List(Of IsiDocComKeyPar)
    ''' <summary>
    ''' Created per document in DocumentoPreProcessar; DocumentoImportar, DocumentoPosProcessar and
    ''' DocumentoCancelarProcessamento all use it, so preprocessing must come first.
    ''' </summary>
    Dim mDocCom As DocumentoComercial = Nothing
    Dim mDocOriginal As Object
    ''' <summary>
    ''' Passed to InsertFromIsiDoc and queried by CustFile_ValidaLinhas through its ARTIGO, ARMAZEM
    ''' and PRUNIT columns.
    ''' </summary>
    Dim mDocOriginalLines As DataTable
    Dim mDocOriginalCpLiv As DataTable
    Dim mAlterouLinhasOriginal As Boolean = False

    ''' <summary>
    ''' Created in ConnectionsOpen; calling SysLog before that throws a NullReferenceException.
    ''' </summary>
    Private mSysLog As Logger = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Message templates for String.Format; in most of them the first placeholder is a code or
    ''' location and the second is the spreadsheet row number held in LinhaDeContagem.
    ''' </summary>
    Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    ''' <summary>
    ''' Takes seven arguments: imported quantity, article, existing quantity and the four parts that
    ''' identify the document.
    ''' </summary>
    Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

#Region "Extra parameters"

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

#End Region

#Region "Data handling"

    Public Property Book As String Implements IDataProvider.Book
        Get
            Return mBook
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    ''' <summary>
    ''' Full path of the lines file; DocumentoParaImportar reads it back from the FileName column of
    ''' the document list.
    ''' </summary>
    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    ''' <summary>
    ''' Each read discards the previous list and returns a new one with a single document, ID "1",
    ''' so the host always sees exactly one entry per run.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim idCount As Integer = 1
            mDocToImport = BuildDocumentsList()
            ' The array fills the first two columns in order, ID and FileName; the other nine
            ' columns are left as DBNull.
            mDocToImport.Rows.Add(New Object() {idCount.ToString, mDataSource})
            Return mDocToImport
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Return Nothing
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

#End Region

#Region "XGCO connection"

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

#End Region

#Region "Document Equivalence"

    ''' <summary>
    ''' The getter returns Nothing; only the setter does work, turning configuration strings into
    ''' origin and destination key pairs.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Return Nothing
        End Get
        Set(value As String())
            Dim aLimpa() As String
            Dim intI As Integer = 0
            Dim docIsi As IsiDocComKeyPar = Nothing
            ' Separar equivalencias de documentos
            mDocsEquival.Clear()
            ' Each assignment clears the list first; a Nothing array makes Length throw, and an
            ' exception on a later entry leaves the entries parsed before it in the list.
            aLimpa = value
            ' Index 0 of the array is skipped, and empty entries are ignored; the set number in
            ' the error messages is this array index.
            For intI = 1 To aLimpa.Length - 1
                If aLimpa(intI) <> "" Then
                    ' An entry has the form origin;destination, for example "FC,1,A,e;EC,,A,S,x",
                    ' which gives origin FC, series "1", sector A and direction E, and destination
                    ' EC, series 0, sector A, Finaliza True.
                    Dim aDocs() As String = aLimpa(intI).Split(";")
                    If aDocs.Length <> 2 Then Throw New Exception("Conjunto " & intI.ToString & " de equivalência de documentos está mal definido.")
                    Dim aOrigem() As String = aDocs(0).Split(",")
                    Dim aDestino() As String = aDocs(1).Split(",")
                    ' Origin must split into exactly four comma fields and destination into
                    ' exactly five, otherwise the whole setter throws.
                    If aOrigem.Length <> 4 Then Throw New Exception("Documento origem do Conjunto " & intI.ToString & " de equivalência de documentos está mal definido.")
                    If aDestino.Length <> 5 Then Throw New Exception("Documento destino do Conjunto " & intI.ToString & " de equivalência de documentos está mal definido.")
                    ' Devolver lista de equivalencia de documentos
                    docIsi = New IsiDocComKeyPar
                    docIsi.Origem.TipoDocumento = aOrigem(0).Trim
                    ' A blank series becomes 0, which CustFile_Equivalencia uses as its fallback
                    ' match for any series.
                    docIsi.Origem.Serie = IIf(aOrigem(1).Trim = "", 0, aOrigem(1).Trim)
                    docIsi.Origem.Sector = aOrigem(2).Trim
                    ' Direction is upper-cased so it matches the upper-cased value
                    ' CustFile_Equivalencia searches with.
                    docIsi.Origem.DirecaoMovimento = aOrigem(3).ToUpper.Trim
                    docIsi.Destino.TipoDocumento = aDestino(0).Trim
                    docIsi.Destino.Serie = IIf(aDestino(1).Trim = "", 0, aDestino(1).Trim)
                    docIsi.Destino.Sector = aDestino(2).Trim
                    ' Finaliza is set only for "S" in any case; any other value leaves the default
                    ' of the new key.
                    If aDestino(3).Trim.ToUpper = "S" Then docIsi.Destino.Finaliza = True
                    mDocsEquival.Add(docIsi)
                End If
            Next intI

        End Set
    End Property
#End Region

#Region "Document specific functions"

    ''' <summary>
    ''' Reports an error when the id is not in the current document list; a list that was never
    ''' built makes Select throw, which lands in the catch with the exception text.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As New Result
        Try
            If IsNothing(DocToImportFindById(id)) Then
                res.Tipo = EnumResultType.swError
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.swError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the document with its lines; failures are not thrown but copied into isiDoc.Res, and
    ''' the header's ExternalId is set even when the id is unknown.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim isiDoc As New IsiDocComercial
        Dim myRes As New Result
        Dim docToImport As DataRow = Nothing

        Try
            docToImport = DocToImportFindById(id)
            If IsNothing(docToImport) Then
                myRes.Tipo = EnumResultType.swError
                myRes.Mensagem = String.Format(errDocIdInvalido, id)
            End If
            ' cabec
            isiDoc.Header.ExternalId = id
            ' Get lines from file
            If myRes.Tipo = Result.EnumResultType.swOK Then
                ' The row is read only after the lookup succeeded, so docToImport is never Nothing
                ' here; the DataRow indexer finds the FileName column despite the different letter
                ' case.
                myRes = CustFile_GetLines(docToImport("Filename"), isiDoc.Lines)
            End If
            ' Validate lines
            If myRes.Tipo = Result.EnumResultType.swOK Then
                ' A file whose rows all have zero quantity or unresolved articles gives no lines;
                ' this check runs only when reading reported no error, since an error result
                ' already carries its own message.
                If isiDoc.Lines.Count = 0 Then
                    myRes.Tipo = EnumResultType.swError
                    myRes.Mensagem = String.Format(errNoValidLines, docToImport("FileName"))
                End If
            End If
        Catch ex As Exception
            myRes.Tipo = EnumResultType.swError
            myRes.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                myRes.Mensagem = myRes.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' Tipo, Mensagem and Erro are all copied, so the host reads the outcome from the document
        ' alone.
        isiDoc.Res.Tipo = myRes.Tipo
        isiDoc.Res.Mensagem = myRes.Mensagem
        isiDoc.Res.Erro = myRes.Erro
        Return isiDoc
    End Function

    ''' <summary>
    ''' Does nothing per document and returns a fresh Result.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim res As New Result
        Return res
    End Function

    ''' <summary>
    ''' Builds a new DocumentoComercial on the shared API object for each document, so mApiXGCO must
    ''' already be initialized by ConnectionsOpen.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar

        Try
            If Not IsNothing(doc) Then
                mDocCom = New DocumentoComercial(mApiXGCO)
            End If
        Catch ex As Exception
            ' A Nothing doc skips the constructor entirely, so this handler runs only when the
            ' constructor throws for a real document.
            doc.Res.Tipo = Result.EnumResultType.swError
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem = doc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Completes the header from the extra parameters and the destination key, resets line flags
    ''' and inserts the document through mDocCom; the outcome goes to isiDoc.Res.
    ''' </summary>
    Public Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim myRes As New Result
        Dim docIsiKey As IsiDocComKeyPar = Nothing
        Dim intLastNDoc As Integer

        ' Prepare and create suitable document
        Try
            ' The destination comes from ExtraParam06 to ExtraParam08 through CustFile_DocACriar,
            ' not from the equivalence list.
            docIsiKey = CustFile_DocACriar(mExtraParam02)
            If IsNothing(docIsiKey) Then
                myRes.Tipo = EnumResultType.swError
                myRes.Mensagem = String.Format(errNoEqvParaDoc, isiDoc.Header.ExternalId)
            Else
                intLastNDoc = 0
                ' "<NOVO>" keeps number 0; any other text goes through Val, which reads leading
                ' digits, so "125x" gives 125 and text with no leading digits gives 0.
                If mExtraParam10 <> "<NOVO>" Then
                    intLastNDoc = Val(mExtraParam10)
                End If
                With isiDoc.Header
                    ' "C" is the movement type and the supplier in ExtraParam09 is the third
                    ' party, the same code used to resolve supplier references in
                    ' CustFile_GetLines.
                    .TipoMovimento = "C"
                    .Terceiro = mExtraParam09
                    .TipoDocumento = docIsiKey.Destino.TipoDocumento
                    .Serie = docIsiKey.Destino.Serie
                    .Sector = docIsiKey.Destino.Sector
                    .NossoNoDocumento = intLastNDoc
                    ' Document, loading and unloading dates are the current day formatted as
                    ' dd-MM-yyyy text.
                    .Data = Format(Now, "dd-MM-yyyy")
                    .TipoPreco = 6
                    .IVAIncluido = 0
                    'Add origin
                    .DataCarga = Format(Now, "dd-MM-yyyy")
                    .DataDescarga = Format(Now, "dd-MM-yyyy")
                    .Origem = elveVo.BaseXGCOApi.NextOrigemDocumento.Manual
                End With
                ' Attention to details
                For Each isiLin As IsiDocComLine In isiDoc.Lines
                    ' This loop also covers the leading comment line and overrides flags set in
                    ' CustFile_GetLines. Price is always taken from the line, discount too unless
                    ' no discount column is set, and VAT and unit always come from defaults.
                    isiLin.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    isiLin.UseDefaultDesconto = mExtraParam05 = ""
                    isiLin.UseDefaultPrecoUnitario = False
                    isiLin.UseDefaultTaxaIva = True
                    isiLin.UseDefaultUnidade = True
                Next
                ' mDocCom must have been created by DocumentoPreProcessar; the result of the
                ' insert replaces myRes and becomes the document's outcome.
                myRes = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)
            End If
        Catch ex As Exception
            myRes.Tipo = EnumResultType.swError
            myRes.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                myRes.Mensagem = myRes.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' Only Tipo and Mensagem are copied here, so Res.Erro keeps the value set when the
        ' document was read.
        isiDoc.Res.Tipo = myRes.Tipo
        isiDoc.Res.Mensagem = myRes.Mensagem
    End Sub

    ''' <summary>
    ''' Releases the original document through mDocCom when one is held; failures go to isiDoc.Res
    ''' rather than being thrown.
    ''' </summary>
    Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar

        Try
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If
        Catch ex As Exception
            isiDoc.Res.Tipo = Result.EnumResultType.swError
            isiDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                isiDoc.Res.Mensagem = isiDoc.Res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Undoes an import: the created document is deleted only when its header carries a non-zero
    ''' number, and the original document is released when one is held.
    ''' </summary>
    Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result
        Try
            If isiDoc.Header.NossoNoDocumento <> 0 Then
                With isiDoc.Header
                    ' The result of Delete becomes the return value unless the release below
                    ' throws.
                    res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If
        Catch ex As Exception
            res.Tipo = EnumResultType.swError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Order matters: the GcHlpDb fields must be set before the logger, whose connection string is
    ''' built from them, and before any helper query made while reading lines.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' Inicialização Helper BD
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword
        ' LogSys
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "RsTaltevik Compras", "Sistema")
        ' API Agility
        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' mApiXGCO exists only after ConnectionsOpen; calling this first throws a
    ''' NullReferenceException, which is not caught here.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Return ApiFinalizar()
    End Function

    ''' <summary>
    ''' Writes through the logger created in ConnectionsOpen, so it cannot be used before the
    ''' connections are open.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Schema of the document list: ten text columns and an integer Estado; DocumentosParaImportar
    ''' fills only ID and FileName.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim docs As New DataTable
        docs.Columns.Add("ID", GetType(String))
        docs.Columns.Add("FileName", GetType(String))
        docs.Columns.Add("Terminal", GetType(String))
        docs.Columns.Add("DataSync", GetType(String))
        docs.Columns.Add("Terceiro", GetType(String))
        docs.Columns.Add("TerceiroNome", GetType(String))
        docs.Columns.Add("DocOrTipo", GetType(String))
        docs.Columns.Add("DocOrSerie", GetType(String))
        docs.Columns.Add("DocOrNumero", GetType(String))
        docs.Columns.Add("DocOrAno", GetType(String))
        docs.Columns.Add("Estado", GetType(Integer))
        Return docs
    End Function
    ''' <summary>
    ''' Recupera detalhes do documento origem associado ao ficheiro de contagem enviado
    ''' </summary>
    ''' <param name="sFilename">Path completo do ficheiro</param>
    ''' <returns>Ficheiro e documento de origem identificado</returns>
    ''' <remarks>O documento tem que ser criado na gestor no momento do envio e o nome tem que corresponder ao identificador</remarks>

    Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
        ' Reads the original document key from fixed positions of the file name after the last
        ' backslash; with a name starting "pENC05000042" the type is "ENC", series "05" and number
        ' "000042", and the next four characters are the year.
        Dim docOriginal As New IsiDocComKey
        Dim sFile As String
        Dim aDoc() As String

        Try
            ' Only backslash separators are handled; a name shorter than sixteen characters makes
            ' Substring throw, and the catch stores the error on the returned key.
            aDoc = sFilename.Split("\")
            sFile = aDoc(UBound(aDoc))
            docOriginal.TipoDocumento = sFile.Substring(1, 3).ToUpper
            docOriginal.Serie = sFile.Substring(4, 2)
            docOriginal.Numero = sFile.Substring(6, 6)
            docOriginal.Ano = sFile.Substring(12, 4)
            docOriginal.DirecaoMovimento = IIf(docOriginal.TipoDocumento = "EMP", "T", "T")
        Catch ex As Exception
            docOriginal.Tipo = EnumResultType.swError
            docOriginal.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                docOriginal.Mensagem = docOriginal.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return docOriginal
    End Function
    ''' <summary>
    ''' Validação da leitura do ficheiro e preenchimento da coleção de linhas do documento a importar
    ''' </summary>
    ''' <param name="Lns">Lista das linhas do documento</param>
    ''' <returns>Objecto resultado da função</returns>
    ''' <remarks>O ficheiro de leitura é aberto sem cabeçalho, as colunas são acedidas pelo Index</remarks>
    Public Function CustFile_GetLines(sFileName As String, Lns As List(Of IsiDocComLine)) As Result
        ' Reads every spreadsheet row, resolves each non-zero quantity to an article and appends
        ' document lines to Lns; row errors accumulate in res while processing continues, so a
        ' result marked as an error can still come back with lines.
        Dim res As New Result
        Dim dtLeituras As DataTable
        Dim dtRow As DataRow

        Dim isiLn As IsiDocComLine = Nothing

        Dim dtArmz As DataTable = Nothing

        Dim fQnt As Double
        Dim strArtigo As String = ""
        Dim sExcepcao As String = ""
        Dim lineNum As Integer = 0

        Try
            ' Columns are looked up by the names held in the extra parameters; a name missing from
            ' the sheet throws an ArgumentException and ends the loop through the catch.
            dtLeituras = (New XclDataReader With {.FileName = sFileName}).ReadDataFile(mBook)
            ' Adiciona Linhas a ficheiro XGCO
            For Each dtRow In dtLeituras.Rows
                ' Counts every data row, skipped or not, so LinhaDeContagem and the messages point
                ' at the row's position in the file.
                lineNum += 1
                fQnt = GcHlpDb.NotNull(dtRow(mExtraParam03), 0)
                ' Rows with zero or empty quantity are skipped silently, with no article lookup
                ' and no error.
                If fQnt <> 0 Then
                    strArtigo = String.Empty
                    ' The own article code column has priority; the supplier reference is tried
                    ' only when this column is unset or blank for the row.
                    If mExtraParam01 <> "" Then
                        strArtigo = GcHlpDb.NotNull(dtRow(mExtraParam01), "")
                    End If
                    '' Check if the code exists
                    If strArtigo = "" Then
                        If mExtraParam02.Trim <> "" Then
                            strArtigo = GcHlpDb.NotNull(dtRow(mExtraParam02), "")
                            If strArtigo <> "" Then
                                ' The supplier reference is resolved for the supplier in
                                ' ExtraParam09; the first column of the first matching row is
                                ' taken as the article code.
                                dtArmz = GcHlpDb.ArtigosByRefFornecedor(mExtraParam09, strArtigo)
                                If dtArmz.Rows.Count > 0 Then
                                    strArtigo = dtArmz.Rows(0).Item(0)
                                Else
                                    sExcepcao = "Código artigo (Fornecedor) <" & strArtigo & "> não existe. Na linha <" & lineNum.ToString & "> do ficheiro a importar."
                                    res.Tipo = EnumResultType.swError
                                    ' Messages are joined with line breaks so a single result
                                    ' lists every bad row; clearing strArtigo keeps the row out of
                                    ' the document.
                                    res.Mensagem = IIf(res.Mensagem.Length = 0, sExcepcao, res.Mensagem & vbCrLf & sExcepcao)
                                    strArtigo = ""
                                End If
                            End If
                        End If
                    Else
                        ' Single quotes are doubled for the SQL literal, so a code O'B is queried
                        ' as 'O''B'.
                        dtArmz = GcHlpDb.ArtigosGenericQuery("CODIGO='" & strArtigo.Replace("'", "''") & "' ", "", GcHlpDb.Atributos.Nenhum)
                        If dtArmz.Rows.Count = 0 Then
                            sExcepcao = "Código artigo (RSTaltevik) <" & strArtigo & "> não existe. Na linha <" & lineNum.ToString & "> do ficheiro a importar."
                            res.Tipo = EnumResultType.swError
                            res.Mensagem = IIf(res.Mensagem.Length = 0, sExcepcao, res.Mensagem & vbCrLf & sExcepcao)
                            strArtigo = ""
                        End If
                    End If
                End If

                ' A row whose article stayed empty, because both code columns were blank or the
                ' lookup failed, adds no line.
                If fQnt <> 0 And strArtigo <> "" Then
                    isiLn = New IsiDocComLine
                    With isiLn
                        .Armazem = mExtraParam11
                        .Artigo = strArtigo
                        .Desconto = ""
                        .DescontoValor = 0
                        .Descricao = ""
                        .Estado = EstadoLinha.Estado1
                        .UseDefaultDescricao = True
                        .Factor = 1
                        .LinhaOriginal = 0
                        .LinhaRelacionada = 0
                        .NumeroDaLinha = 0
                        .NumeroOriginal = 0
                        .OrDoc = ""
                        .OrAno = 0
                        .OrNum = 0
                        .OrSerie = 0
                        If mExtraParam04 = "" Then
                            .PrecoUnitario = 0
                        Else
                            Dim dPrc As Double = 0
                            ' Dots become commas before parsing with the current culture, so
                            ' "12.5" reads as 12.5 where the comma is the decimal mark; unparsable
                            ' text leaves dPrc at 0.
                            Double.TryParse(GcHlpDb.NotNull(dtRow.Item(mExtraParam04).ToString, "").Replace(".", ","), dPrc)
                            .PrecoUnitario = dPrc
                        End If
                        .UseDefaultPrecoUnitario = False
                        .Quantidade = fQnt
                        ' With no discount column the rate is 0 and the article's default
                        ' discount is used, as DocumentoImportar sets it again on every line.
                        If mExtraParam05 = "" Then
                            .TaxaDesconto = 0
                            .UseDefaultDesconto = True
                        Else
                            .TaxaDesconto = GcHlpDb.NotNull(dtRow(mExtraParam05), 0)
                            .UseDefaultDesconto = False
                        End If
                        .TaxaIva = 0
                        .UseDefaultTaxaIva = True
                        .TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        .UseDefaultUnidade = True
                        .ValorDescontoLinha = 0
                        .Vendedor = ""
                        .NossoLote = ""
                        .VossoLote = ""
                        .DataValidadeLote = ""
                        .NumeroSerie = ""
                        .MotivoIsencao = ""
                        .LinhaDeContagem = lineNum
                        .EcotaxaProcessada = False
                    End With
                    ' The first accepted row is preceded by a comment line stamped with the import
                    ' time, so three valid rows give four lines.
                    If Lns.Count = 0 Then
                        Dim lnComment As New IsiDocComLine
                        lnComment.Artigo = ""
                        lnComment.Descricao = "Importação em " & Format(Now, "dd-MM-yyyy") & "  " & Format(Now, "HH:mm")
                        lnComment.Estado = EstadoLinha.Estado1
                        lnComment.UseDefaultDescricao = False
                        lnComment.PrecoUnitario = 0
                        lnComment.UseDefaultPrecoUnitario = False
                        lnComment.Quantidade = 0
                        lnComment.UseDefaultTaxaIva = False
                        lnComment.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        lnComment.UseDefaultUnidade = False
                        Lns.Add(lnComment)
                    End If
                    Lns.Add(isiLn)
                End If
            Next
        Catch ex As Exception
            ' An exception replaces any row messages gathered so far with its own text.
            res.Tipo = EnumResultType.swError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Checks each line against known locations, composition, the original document's lines and
    ''' stock, and copies warehouse and price from the original line; every failure is appended to
    ''' one message instead of stopping.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As IsiDocComercial) As Result
        Dim res As New Result
        Dim dtArt As DataTable = Nothing
        Dim drLnsLocs() As DataRow
        Dim drLnsMovs As DataRow()

        Try
            dtArt = GcHlpDb.CaltavoLocalizacoesGet("", "")
            For Each lin As IsiDocComLine In docimp.Lines
                drLnsLocs = dtArt.Select("LOCAL='" & lin.CaltaVoLocal & "' ")
                If drLnsLocs.Count = 0 Then
                    res.Tipo = EnumResultType.swError
                    ' The first message is added without a leading line break, later ones with
                    ' one.
                    res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem), vbCrLf & String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem))
                End If
                ' The destination location is checked only when one is set on the line.
                If Not IsNothing(lin.CaltaVoLocalDest) Then
                    drLnsLocs = dtArt.Select("LOCAL='" & lin.CaltaVoLocalDest & "' ")
                    If drLnsLocs.Count = 0 Then
                        res.Tipo = EnumResultType.swError
                        res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem), vbCrLf & String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem))
                    End If
                End If
                ' An article for which ArtigoTemComposicao returns true is reported with the
                ' errNaoComposto text.
                If GcHlpDb.ArtigoTemComposicao(lin.Artigo) Then
                    res.Tipo = EnumResultType.swError
                    res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem), vbCrLf & String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem))
                End If
                ' When the article appears on several original lines, the first match supplies
                ' warehouse and price.
                drLnsMovs = mDocOriginalLines.Select("ARTIGO='" & lin.Artigo & "'")
                ' Busca o produto origem
                If drLnsMovs.Count = 0 Then
                    res.Tipo = EnumResultType.swError
                    res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem), vbCrLf & String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem))
                Else
                    ' Preenche armazem e preço
                    lin.Armazem = drLnsMovs(0).Item("ARMAZEM")
                    lin.PrecoUnitario = drLnsMovs(0).Item("PRUNIT")
                    ' Stock is checked in the warehouse just copied from the original line, so
                    ' both must be read before this call.
                    If GcHlpDb.ArtigoTemExistenciaSuficiente(lin.Artigo, lin.Quantidade, lin.Armazem) = False Then
                        res.Tipo = EnumResultType.swError
                        res.Mensagem &= IIf(res.Mensagem.Length = 0, String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem), vbCrLf & String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem))
                    End If
                End If
            Next
        Catch ex As Exception
            res.Tipo = EnumResultType.swError
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                res.Mensagem = res.Mensagem & vbCrLf & ex.InnerException.Message
            End If
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Validações e tratamento dos documentos origem
    ''' </summary>
    ''' <param name="isiDoc">Documento a processar</param>
    ''' <remarks>Tem que estar sempre disponivel um documento origem, nem que ele seja criado com quantidades zero</remarks>
    Private Function CustFile_Equivalencia(isiDoc As IsiDocComercial) As IsiDocComKeyPar
        ' Finds the equivalence for the first original document: first an exact match on type,
        ' series, sector and direction, then the same with series 0; returns Nothing when there is
        ' no original or no match.
        Dim dToSearchKey As IsiDocComKeyPar = Nothing

        ' Doc origem a obter
        Dim tDoc As String = String.Empty
        Dim iSer As Integer = 0
        Dim cSe As String = String.Empty
        Dim dMv As String = String.Empty
        ' Tem que ter doc origem
        If isiDoc.DocsOriginais.Count > 0 Then
            ' Doc origem em causa de um documento
            tDoc = isiDoc.DocsOriginais.Item(0).TipoDocumento.ToUpper
            iSer = isiDoc.DocsOriginais.Item(0).Serie
            cSe = isiDoc.DocsOriginais.Item(0).Sector.ToUpper
            dMv = isiDoc.DocsOriginais.Item(0).DirecaoMovimento.ToUpper
            dToSearchKey = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tDoc AndAlso
                                                           x.Origem.Serie = iSer AndAlso
                                                           x.Origem.Sector = cSe AndAlso
                                                           x.Origem.DirecaoMovimento = dMv)
            ' Segunda procura é com serie = 0
            If IsNothing(dToSearchKey) Then
                ' For example, an original of type FC, series 3, sector A, direction E with no
                ' series 3 entry matches an entry configured with a blank series, which the setter
                ' stored as 0.
                dToSearchKey = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tDoc AndAlso
                                                       x.Origem.Serie = 0 AndAlso
                                                       x.Origem.Sector = cSe AndAlso
                                                       x.Origem.DirecaoMovimento = dMv)
            End If

        End If
        Return dToSearchKey
    End Function
    ''' <summary>
    ''' Preenche o documento destino a criar de acordo com equivalencia
    ''' </summary>
    ''' <param name="param">Documento destino a criar</param>
    ''' <returns>Objecto documento destino a criar</returns>
    ''' <remarks></remarks>
    Private Function CustFile_DocACriar(param As String) As IsiDocComKeyPar
        ' Builds the destination from ExtraParam06 to ExtraParam08 with Finaliza and Imprime off;
        ' the origin part of the pair is left as created.
        Dim Dest As New IsiDocComKeyPar

        Dest.Destino.TipoDocumento = mExtraParam06
        Dest.Destino.Serie = mExtraParam07
        Dest.Destino.Sector = mExtraParam08
        Dest.Destino.Finaliza = False
        Dest.Destino.Imprime = False
        Return Dest
    End Function


    ''' <summary>
    ''' Returns the first row of the document list whose ID equals id, or Nothing when none matches,
    ''' since an empty array has upper bound -1 and the loop never runs.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim dIdResult As DataRow = Nothing
        Dim dIdSearch As String
        Dim dIdsFound() As DataRow

        dIdSearch = "Id ='" & id & "'"
        dIdsFound = mDocToImport.Select(dIdSearch)
        For intI = 0 To dIdsFound.GetUpperBound(0)
            dIdResult = dIdsFound(intI)
            Exit For
        Next
        Return dIdResult
    End Function
    ''' <summary>
    ''' Nova API v2017
    ''' </summary>
    ''' <returns></returns>
    Private Function ApiInicializar() As Result
        ' The API object is created and its version set only once; later calls reuse it and only
        ' run Inicializar again with the seven connection values.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
            mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.v2014
        End If

        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim res As New Result

        ' Ends the API session and returns a fresh Result whatever Terminar does, so only an
        ' exception signals failure.
        mApiXGCO.Terminar()
        Return res
    End Function

End Class
