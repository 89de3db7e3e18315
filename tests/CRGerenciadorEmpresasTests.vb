Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each method of CRGerenciadorEmpresas as its callers use it, against the PostgreSQL of setup.sh
''' (CR_CONEXAO). The tables are emptied before each test; messages are read off standard error.
''' </summary>
Public Class CRGerenciadorEmpresasTests
    Implements IDisposable

    ''' <summary>
    ''' One connection serves the helpers, Valor and the managers they build; the constructor opens
    ''' it and Dispose closes it.
    ''' </summary>
    Private ReadOnly mCnx As New ADODB.Connection
    ''' <summary>
    ''' CRGerenciadorDeErros writes each message to standard error, so the constructor points it
    ''' here and tests search this text for "Erro N".
    ''' </summary>
    Private ReadOnly mErros As New StringWriter
    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the real stream from
    ''' before the redirect, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly mErroOriginal As TextWriter = Console.Error
    ''' <summary>
    ''' A new directory per test instance, so logo files from one test never meet another's; "N"
    ''' gives the Guid without hyphens.
    ''' </summary>
    Private ReadOnly mTmpPath As String = Path.Combine(Path.GetTempPath(), "crempmgr-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        mCnx.Open(If(Environment.GetEnvironmentVariable("CR_CONEXAO"), "Host=localhost;Username=crempmgr;Password=crempmgr;Database=crempmgr"))
        ' xUnit builds a fresh instance for every test, so each test starts on empty tables; the
        ' database is shared, hence parallel runs are disabled.
        mCnx.Execute("DELETE FROM EMPRESA; DELETE FROM EMPRESA_LOGOTIPO; DELETE FROM EMPRESA_DESCRITOR; DELETE FROM PARAMETRO_INSTALACAO")
        Directory.CreateDirectory(mTmpPath)
        ' The redirect comes last, after the database work above.
        Console.SetError(mErros)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetError(mErroOriginal)
        mCnx.Close()
        ' Recursive delete also removes the logo files the manager wrote under CR_TempPath.
        Directory.Delete(mTmpPath, True)
    End Sub

    ''' <summary>
    ''' Station 3 is what names the logo file asserted in BuscaLogotipo_GravaOArquivoDaEstacao.
    ''' </summary>
    Private Function NovoGerenciador() As CRGerenciadorEmpresas
        Dim lEmp As New CRGerenciadorEmpresas
        lEmp.CR_BDConexao = mCnx
        lEmp.CR_TotalSet = False
        lEmp.CR_BDClasse = 1
        lEmp.CR_TempPath = mTmpPath
        lEmp.CR_NroEstacao = 3
        Return lEmp
    End Function

    ''' <summary>
    ''' pModo 1 is inclusion and 2 is change, as in Exemplo; the manager comes back so tests can
    ''' read CR_Retorno.
    ''' </summary>
    Private Function Salva(ByVal pCod As String, ByVal pRazao As String, ByVal pMae As String, ByVal pModo As Short) As CRGerenciadorEmpresas
        Dim lEmp = NovoGerenciador()
        lEmp.CR_CodEmpresa = pCod
        lEmp.CR_RazaoSocial = pRazao
        lEmp.CR_NomeFantasia = "Fantasia " & pCod
        lEmp.CR_TipoEmpresa = "M"
        lEmp.CR_CodEmpresaHolding = pMae
        lEmp.CR_Salva(pModo)
        Return lEmp
    End Function

    Private Function Busca(ByVal pCod As String) As CRGerenciadorEmpresas
        Dim lEmp = NovoGerenciador()
        lEmp.CR_CodEmpresa = pCod
        lEmp.CR_BuscaEmpresas()
        Return lEmp
    End Function

    Private Function SalvaComLogotipo(ByVal pImagem As Byte()) As CRGerenciadorEmpresas
        Dim lArq = Path.Combine(mTmpPath, "logo.bmp")
        File.WriteAllBytes(lArq, pImagem)
        SalvaComLogotipo = Salva("001", "Matriz", "001", 1)
        SalvaComLogotipo.CR_InsereLogotipo(lArq)
    End Function

    ''' <summary>
    ''' Queries alias their column as v; an empty result gives Nothing, and COUNT(*) comes back as a
    ''' 64-bit value, hence the 1L checks.
    ''' </summary>
    Private Function Valor(ByVal pSql As String) As Object
        Dim lDset = mCnx.Execute(pSql)
        Return If(lDset.EOF, Nothing, lDset("v").Value)
    End Function

    '---Without a connection or a database class no method reaches the database
    <Fact> Public Sub SemConexaoOuClasse_Exibe1002e1020()
        ' With no connection the call stops at 1002; once a connection is set, the unset database
        ' class (0) stops it at 1020.
        Dim lEmp As New CRGerenciadorEmpresas
        lEmp.CR_BuscaEmpresas()
        Assert.Equal(2S, lEmp.CR_Retorno)
        Assert.Contains("Erro 1002", mErros.ToString())

        lEmp.CR_BDConexao = mCnx
        lEmp.CR_Salva(1)
        Assert.Equal(2S, lEmp.CR_Retorno)
        Assert.Contains("Erro 1020", mErros.ToString())
    End Sub

    <Fact> Public Sub CadastroVazio_ZeroSemLinhasUmComLinhas()
        Assert.Equal(0S, NovoGerenciador().CR_CadastroVazio())
        Salva("001", "Matriz", "001", 1)
        Assert.Equal(1S, NovoGerenciador().CR_CadastroVazio())
    End Sub

    <Fact> Public Sub Salva_IncluiAlteraEGravaDescritor()
        Assert.Equal(0S, Salva("001", "Matriz", "001", 1).CR_Retorno)
        ' With PARAMETRO_INSTALACAO emptied by the constructor, the descriptor written on
        ' inclusion holds "000".
        Assert.Equal("000", Valor("SELECT dcrCodEmpLotac AS v FROM EMPRESA_DESCRITOR WHERE dcrCodEmpresa='001'"))
        Assert.Equal(0S, Salva("001", "Matriz Nova", "001", 2).CR_Retorno)
        Dim lEmp = Busca("001")
        Assert.Equal("Matriz Nova", lEmp.CR_RazaoSocial)
        Assert.Equal("Fantasia 001", lEmp.CR_NomeFantasia)
        Assert.Equal("M", lEmp.CR_TipoEmpresa)
    End Sub

    <Fact> Public Sub Salva_ModoQueNaoConfere_Exibe45SemGravar()
        Assert.Equal(2S, Salva("001", "Nunca", "001", 2).CR_Retorno)
        Assert.Null(Valor("SELECT empRazaoSocial AS v FROM EMPRESA"))
        Salva("001", "Matriz", "001", 1)
        Assert.Equal(2S, Salva("001", "Outra", "001", 1).CR_Retorno)
        Assert.Equal("Matriz", Valor("SELECT empRazaoSocial AS v FROM EMPRESA"))
        ' The space after 45 keeps longer numbers such as 450 from matching; one message per
        ' refused save gives 2.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(mErros.ToString(), "Erro 45 ").Count)
    End Sub

    <Fact> Public Sub Salva_NomeComApostrofoEPercent_VoltaComoDigitado()
        ' Through CRSql's $[...], the ' would be doubled, and "%" followed by a space has no
        ' digit, so it is copied as it is.
        Salva("001", "D'Ávila 50% Ltda", "001", 1)
        Assert.Equal("D'Ávila 50% Ltda", Busca("001").CR_RazaoSocial)
    End Sub

    <Fact> Public Sub BuscaEmpresas_ListaTodasEmOrdem()
        ' Saved as 003, 001, 002 but read back sorted, so the order comes from the search, not
        ' from insertion.
        Salva("003", "Terceira", "001", 1)
        Salva("001", "Primeira", "001", 1)
        Salva("002", "Segunda", "001", 1)
        Dim lEmp = NovoGerenciador()
        lEmp.CR_TotalSet = True
        lEmp.CR_BuscaEmpresas()
        Dim lLidas As New List(Of String)
        Do While lEmp.CR_Retorno = 0
            lLidas.Add(lEmp.CR_CodEmpresa & " " & lEmp.CR_RazaoSocial)
            lEmp.CR_LeProximo()
        Loop
        Assert.Equal({"001 Primeira", "002 Segunda", "003 Terceira"}, lLidas)
        ' After the last row CR_LeProximo leaves 1, and CR_NroRegistros counts the 3 rows read.
        Assert.Equal(1S, lEmp.CR_Retorno)
        Assert.Equal(3, lEmp.CR_NroRegistros)
    End Sub

    <Fact> Public Sub BuscaEmpresas_CodigoDesconhecido_Retorno1()
        Salva("001", "Matriz", "001", 1)
        Dim lEmp = Busca("009")
        Assert.Equal(1S, lEmp.CR_Retorno)
        Assert.Equal(0, lEmp.CR_NroRegistros)
    End Sub

    <Fact> Public Sub HoldingUnica_UmaOuVarias()
        ' 001 is its own holding and 002 hangs under it: one holding gives 0; adding 003 as its
        ' own holding gives 1.
        Salva("001", "Holding", "001", 1)
        Salva("002", "Filial", "001", 1)
        Assert.Equal(0S, NovoGerenciador().CR_HoldingUnica())
        Salva("003", "Outra holding", "003", 1)
        Assert.Equal(1S, NovoGerenciador().CR_HoldingUnica())
    End Sub

    <Fact> Public Sub AlteraChaveAtivacao_GravaNaEmpresaCorrente()
        Salva("001", "Matriz", "001", 1)
        Salva("002", "Filial", "001", 1)
        Dim lEmp = Busca("002")
        ' The key goes only to the loaded company, 002; 001 keeps 0.
        lEmp.CR_AlteraChaveAtivacao(1234)
        Assert.Equal(0S, lEmp.CR_Retorno)
        Assert.Equal(1234, Busca("002").CR_ChaveAtivacao)
        Assert.Equal(0, Busca("001").CR_ChaveAtivacao)
    End Sub

    <Fact> Public Sub InsereLogotipo_GravaOArquivoNaEmpresa()
        Dim lArq = Path.Combine(mTmpPath, "logo.bmp")
        File.WriteAllBytes(lArq, {1, 2, 3})
        Dim lEmp = Salva("001", "Matriz", "001", 1)
        Assert.True(lEmp.CR_InsereLogotipo(lArq))
        File.WriteAllBytes(lArq, {9, 8, 7, 6})
        ' The second store replaces the first, so one row remains, holding the later bytes; a
        ' missing file gives False and changes nothing.
        Assert.True(lEmp.CR_InsereLogotipo(lArq))
        Assert.False(lEmp.CR_InsereLogotipo(Path.Combine(mTmpPath, "falta.bmp")))
        Assert.Equal(New Byte() {9, 8, 7, 6}, Valor("SELECT Imagem AS v FROM EMPRESA_LOGOTIPO WHERE CodEmpresa='001'"))
        Assert.Equal(1L, Valor("SELECT COUNT(*) AS v FROM EMPRESA_LOGOTIPO"))
    End Sub

    <Fact> Public Sub InsereLogotipo_AcimaDe64000Bytes_Exibe834()
        Dim lArq = Path.Combine(mTmpPath, "logo.bmp")
        ' New Byte(64000) {} has upper bound 64000, so 64001 bytes, one past the limit of message
        ' 834.
        File.WriteAllBytes(lArq, New Byte(64000) {})
        Assert.False(Salva("001", "Matriz", "001", 1).CR_InsereLogotipo(lArq))
        Assert.Contains("Erro 834", mErros.ToString())
        Assert.Null(Valor("SELECT CodEmpresa AS v FROM EMPRESA_LOGOTIPO"))
    End Sub

    <Fact> Public Sub BuscaLogotipo_GravaOArquivoDaEstacao()
        Dim lEmp = SalvaComLogotipo({66, 77, 5, 0, 255})
        Dim lTmp = lEmp.CR_BuscaLogotipo()
        ' L, station 3 and code 001 give L3001.tmp; a company with no logo gives "".
        Assert.EndsWith("L3001.tmp", lTmp)
        Assert.Equal(New Byte() {66, 77, 5, 0, 255}, File.ReadAllBytes(lTmp))
        Assert.Equal("", Salva("002", "Sem logo", "001", 1).CR_BuscaLogotipo())
    End Sub

    <Fact> Public Sub Logotipo_SemCodigoOuSemCaminho_Exibe557e1036()
        Dim lEmp = NovoGerenciador()
        ' Without a code both logo methods refuse with 557, so it appears twice; then an empty
        ' temp path gives 1036.
        Assert.False(lEmp.CR_InsereLogotipo("logo.bmp"))
        Assert.Equal("", lEmp.CR_BuscaLogotipo())
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(mErros.ToString(), "Erro 557 ").Count)
        lEmp.CR_CodEmpresa = "001"
        lEmp.CR_TempPath = ""
        Assert.Equal("", lEmp.CR_BuscaLogotipo())
        Assert.Contains("Erro 1036", mErros.ToString())
    End Sub

    <Fact> Public Sub GeraDescritor_SegueOsParametrosERegrava()
        ' Rows are (sequence, content): 1='1' with 2='0' gives lotação "000" and centro de custo
        ' "001".
        mCnx.Execute("INSERT INTO PARAMETRO_INSTALACAO VALUES (1, '1'), (2, '0')")
        Assert.True(NovoGerenciador().CR_GeraDescritor("001"))
        Assert.Equal("000", Valor("SELECT dcrCodEmpLotac AS v FROM EMPRESA_DESCRITOR"))
        Assert.Equal("001", Valor("SELECT dcrCodEmpCCusto AS v FROM EMPRESA_DESCRITOR"))

        mCnx.Execute("UPDATE PARAMETRO_INSTALACAO SET parInsConteudoParam = '0' WHERE parInsNroSequencial = 1")
        ' With sequence 1 set to '0', lotação becomes "001", and the count staying 1 shows the
        ' descriptor is rewritten, not added.
        Assert.True(NovoGerenciador().CR_GeraDescritor("001"))
        Assert.Equal("001", Valor("SELECT dcrCodEmpLotac AS v FROM EMPRESA_DESCRITOR"))
        Assert.Equal(1L, Valor("SELECT COUNT(*) AS v FROM EMPRESA_DESCRITOR"))
    End Sub

    <Fact> Public Sub Dispose_ApagaOsLogotiposDaEstacao()
        Dim lEmp = SalvaComLogotipo({1, 2, 3})
        Dim lTmp = lEmp.CR_BuscaLogotipo()
        ' A station 4 file in the same directory must survive, since only station 3's logos are
        ' removed.
        Dim lOutraEstacao = Path.Combine(mTmpPath, "L4001.tmp")
        File.WriteAllBytes(lOutraEstacao, {1})
        lEmp.Dispose()
        Assert.False(File.Exists(lTmp))
        Assert.True(File.Exists(lOutraEstacao))
    End Sub
End Class
