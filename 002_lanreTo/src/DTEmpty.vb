' Fills the IDataProvider role with no data source behind it. Apart from the ExtraParam setters
' and SysLog, every property accessor and method raises NotImplementedException as soon as it is
' called. A caller therefore reaches that exception at the first document or connection member it
' uses, while code that only assigns ExtraParam values runs through. SysLog keeps one Logger in
' mSysLog, built on first use and reused by every later entry, so logging needs no earlier call of
' any kind.
Imports elveVo
Imports isiXGCOCore2017

Public Class DTEmpty
    Implements IDataProvider

    Private mBook As String
    Private mDataSource As String
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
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
    ''' Stays Nothing until the first SysLog call creates it. After that, the same Logger instance
    ''' handles every entry for the life of this object, and no member here disposes or replaces it.
    ''' </summary>
    Private mSysLog As Logger = Nothing

    ''' <summary>
    ''' ExtraParam01 to ExtraParam11 all share this shape. Assigning a value succeeds and stores it
    ''' in the matching mExtraParamNN field, but reading the property throws
    ''' NotImplementedException. Code that sets a parameter and then reads it back fails on the
    ''' read, not on the write.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    ''' <summary>
    ''' From here on, each property throws in both Get and Set. Even a plain configuration
    ''' assignment such as Book or DataSource fails at once, unlike the ExtraParam setters above.
    ''' </summary>
    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Both document tables are read-only and throw on read, so no DataTable, empty or otherwise,
    ''' is ever returned. A caller cannot take an empty table from this provider as a sign that
    ''' there is no work.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The XGCO settings and the BD settings below follow the same pattern as Book. Both accessors
    ''' throw, so none of these values can be stored or retrieved through this class.
    ''' </summary>
    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The array setter throws before it looks at its argument. Passing Nothing or an empty array
    ''' gives the same NotImplementedException as passing a filled one.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String())
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The three lookups by docId throw before the argument is examined. A Nothing, empty or
    ''' unknown id therefore produces NotImplementedException, not a failed Result or a Nothing
    ''' document.
    ''' </summary>
    Public Function DocumentoEmProcessamento(docId As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Throw New NotImplementedException()
    End Function

    Public Function DocumentoParaImportar(docId As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Throw New NotImplementedException()
    End Function

    Public Function DocumentoProcessado(docId As String) As Result Implements IDataProvider.DocumentoProcessado
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The pre-process, import and post-process steps take an IsiDocComercial but raise the
    ''' exception without touching it, so the document passed in is left as it was.
    ''' </summary>
    Public Sub DocumentoPreProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Throw New NotImplementedException()
    End Sub

    Public Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Throw New NotImplementedException()
    End Sub

    Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Raises the exception instead of returning a Result, so a caller that expects a Result
    ''' describing the cancellation gets an exception in its place.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Neither connection method opens or closes anything; both throw. The object has no open or
    ''' closed state to track, and SysLog works the same whether or not either method was called.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        Throw New NotImplementedException()
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The only member that does work: it forwards the text and entry type to the logger and passes
    ''' True as the third argument. The logger is made on GcHlpDb's connection string at the first
    ''' entry, since ConnectionsOpen does not set one here.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' Because of the IsNothing check, the connection string is built only once. A later change
        ' in what DbSysBuildConnectionString returns does not reach the logger already stored. If
        ' the Logger constructor throws, mSysLog stays Nothing and the next call tries to build it
        ' again.
        If IsNothing(mSysLog) Then mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Empty", "Sistema")
        ' Texto and tipo pass through unchanged, so an empty or Nothing text reaches WriteEntry as
        ' it is. Any exception from WriteEntry propagates to the caller, since nothing here
        ' catches it.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub
End Class
