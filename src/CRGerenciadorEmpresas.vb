''' <summary>
''' Holds one company record from the EMPRESA table in private fields exposed as CR_ properties, and
''' moves it between those fields and the database. Before any database method, the caller must
''' assign CR_BDConexao and CR_BDClasse, because fConectado refuses to run while the connection is
''' Nothing or the database class is still -1. CR_BuscaEmpresas opens mDset and loads the first row
''' through sMoveDados, and CR_LeProximo walks the remaining rows with the same routine. CR_Salva
''' inserts or updates the row and then rebuilds the matching EMPRESA_DESCRITOR row through
''' fSetEmpDescritor. Every SQL text except the logo commands passes through oSql.CR_Traduz, and
''' only its CR_SQLGerado result is executed. Subs report their status through CR_Retorno, while the
''' Functions return their own values.
''' </summary>
<System.Runtime.InteropServices.ProgId("CREmpMgr77.CRGerenciadorEmpresas")> <VBLibrary.VB6Object("CREmpMgr77.CRGerenciadorEmpresas")> Public Class CRGerenciadorEmpresas
    Implements IDisposable
    '+---------------------------------------------------------------------------
    '| Constantes
    '+---------------------------------------------------------------------------
    Private Const CT_NROCODEMP As Short = 13
    '+---------------------------------------------------------------------------
    '| Propriedades da Classe
    '+---------------------------------------------------------------------------
    Private mCnx As ADODB.Connection
    ''' <summary>
    ''' Cursor opened by CR_BuscaEmpresas and advanced by CR_LeProximo; sMoveDados copies its
    ''' current row into the emp fields, so it must stay open between those calls.
    ''' </summary>
    Private mDset As ADODB.Recordset
    ''' <summary>
    ''' Status read through CR_Retorno: 0 after success, 1 when no row is found or the cursor has
    ''' passed the last row, 2 on any failure.
    ''' </summary>
    Private mRetorno As Short
    ''' <summary>
    ''' When True, CR_BuscaEmpresas drops the company-code filter and reads every EMPRESA row.
    ''' Assigning CR_BDConexao sets it to True, so CR_TotalSet only takes effect when assigned after
    ''' the connection.
    ''' </summary>
    Private mTotalSet As Boolean
    ''' <summary>
    ''' Starts at -1 in Class_Initialize_VB6; fConectado blocks every database method until
    ''' CR_BDClasse replaces that value.
    ''' </summary>
    Private mTipoBanco As Short
    ''' <summary>
    ''' Rows copied since the last CR_BuscaEmpresas: loading the first row gives 1, and each
    ''' CR_LeProximo that lands on a row adds 1.
    ''' </summary>
    Private mNroRegs As Integer
    ''' <summary>
    ''' Becomes part of the temporary logo file name and of the wildcard pattern deleted when the
    ''' object is disposed.
    ''' </summary>
    Private mNroEstacao As Short
    Private mInicializado As Boolean
    '---Propriedades da Classe EMPRESA
    '   Chave Primária da Classe - Código da Empresa
    Private mempCodEmpresa As String = ""
    '   Atributos da Classe
    Private mempRazaoSocial As String = ""
    Private mempNomeFantasia As String = ""
    Private mempTipoEmpresa As String = ""
    Private mempCodEmpresaMae As String = ""
    ''' <summary>
    ''' Read from and written to the column empNroLicenca.
    ''' </summary>
    Private mempChaveAtivacao As Integer
    ''' <summary>
    ''' Folder for temporary logo files; CR_BuscaLogotipo appends a missing trailing backslash to
    ''' this field itself, so the change persists for later calls and for the cleanup pattern.
    ''' </summary>
    Private mTmpPath As String = ""
    '+---------------------------------------------------------------------------
    '| Objetos utilizados
    '+---------------------------------------------------------------------------
    Private oLib As CRLib80.CRBiblioteca
    Private oErr As CRErro80.CRGerenciadorDeErros
    ''' <summary>
    ''' Translates the SQL text built here; the text with the $[ ] and % markers is never sent to
    ''' the connection directly.
    ''' </summary>
    Private oSql As CRSql80.CRSql
    '+---------------------------------------------------------------------------
    '| Propriedades da Classe
    '+---------------------------------------------------------------------------
    '   Chave Primária da Classe - Código da Empresa
    Public Property CR_CodEmpresa() As String
        Get
            CR_CodEmpresa = mempCodEmpresa
        End Get
        Set(ByVal Value As String)
            mempCodEmpresa = Value
        End Set
    End Property
    '   Atributos da Classe de Empresa
    Public Property CR_RazaoSocial() As String
        Get
            CR_RazaoSocial = mempRazaoSocial
        End Get
        Set(ByVal Value As String)
            mempRazaoSocial = Value
        End Set
    End Property
    Public Property CR_NomeFantasia() As String
        Get
            CR_NomeFantasia = mempNomeFantasia
        End Get
        Set(ByVal Value As String)
            mempNomeFantasia = Value
        End Set
    End Property
    Public Property CR_TipoEmpresa() As String
        Get
            CR_TipoEmpresa = mempTipoEmpresa
        End Get
        Set(ByVal Value As String)
            mempTipoEmpresa = Value
        End Set
    End Property
    Public Property CR_CodEmpresaHolding() As String
        Get
            CR_CodEmpresaHolding = mempCodEmpresaMae
        End Get
        Set(ByVal Value As String)
            mempCodEmpresaMae = Value
        End Set
    End Property
    Public Property CR_ChaveAtivacao() As Integer
        Get
            CR_ChaveAtivacao = mempChaveAtivacao
        End Get
        Set(ByVal Value As Integer)
            mempChaveAtivacao = Value
        End Set
    End Property
    '   Conexão ADO
    Public Property CR_BDConexao() As ADODB.Connection
        Get
            CR_BDConexao = mCnx
        End Get
        Set(ByVal Value As ADODB.Connection)
            mCnx = Value
            ' Connecting resets the fetch mode to the whole table, so any earlier CR_TotalSet
            ' value is lost.
            mTotalSet = True
        End Set
    End Property
    '   Retorno de Métodos
    Public ReadOnly Property CR_Retorno() As Short
        Get
            CR_Retorno = mRetorno
        End Get
    End Property
    '   Número de Registros - lido no EOF
    Public ReadOnly Property CR_NroRegistros() As Integer
        Get
            CR_NroRegistros = mNroRegs
        End Get
    End Property
    '   Determina se busca toda a classe ou o registro atual
    Public WriteOnly Property CR_TotalSet() As Boolean
        Set(ByVal Value As Boolean)
            mTotalSet = Value
        End Set
    End Property
    Public WriteOnly Property CR_TempPath() As String
        Set(ByVal Value As String)
            mTmpPath = Value
        End Set
    End Property
    '   Usados para montagens de Arquivos temporários
    Public WriteOnly Property CR_NroEstacao() As Short
        Set(ByVal Value As Short)
            mNroEstacao = Value
        End Set
    End Property
    '   Propriedade de conexão com a SQL e de SQL
    Public WriteOnly Property CR_BDClasse() As Short
        Set(ByVal Value As Short)
            mTipoBanco = Value
            ' The class is passed on to oSql at once, and the schema is cleared every time the
            ' class changes.
            With oSql
                .CR_DBClasse = mTipoBanco
                .CR_DBEsquema = ""
            End With
        End Set
    End Property
    '+--------------------------------------------------------------------------
    '| Métodos Públicos 
    '+--------------------------------------------------------------------------
    '----------------------------------------------------------------
    '  Verifica a configuração do ambiente
    '  Entrada: --- Nenhuma ---
    '  Saida  : Integer
    '         : -1 , erro no acesso ao banco
    '         :  0 , Holding única
    '         :  1 , Múltiplas holdings
    '  Uso: - instalação
    '----------------------------------------------------------------
    Public Function CR_HoldingUnica() As Short
        On Error GoTo CR_HoldingUnica_Erro

        Dim bOk As Boolean
        Dim lSql As String = ""
        Dim lDset As ADODB.Recordset

        CR_HoldingUnica = 0

        ' A missing connection or unset database class ends the call here after fConectado has
        ' already shown its error.
        bOk = fConectado("Método: CR_HoldingUnica")
        If Not bOk Then Exit Function

        '---Base de empresa é a para identificar se for holding Única
        '   ou Múltiplas holdings
        lSql = "SELECT COUNT(empCodEmpresa) AS C"
        lSql = lSql & " FROM EMPRESA"
        ' Counts companies whose parent code equals their own code, that is, companies recorded as
        ' their own holding.
        lSql = lSql & " WHERE empCodEmpresa=empCodEmpresaMae"
        With oSql
            bOk = .CR_Traduz(lSql, False)
            If bOk Then
                lDset = mCnx.Execute(.CR_SQLGerado, , 0)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_HoldingUnica", 0)
                CR_HoldingUnica = -1
                GoTo Finaliza
            End If
        End With

        If Not lDset.EOF Then
            ' The concatenated text is converted back to a number for the comparison: a count of 2
            ' gives "02", which is 2 > 1, so the result is 1; counts of 0 or 1 leave the result at
            ' 0.
            If 0 & lDset("c").Value > 1 Then
                CR_HoldingUnica = 1 'Múltiplas holdings
            End If
        End If

Finaliza:
        ' Every exit path passes here, including the one where the error handler resumes, so the
        ' recordset is released once.
        lDset = Nothing

        Exit Function


CR_HoldingUnica_Erro:
        oErr.CR_TrataErros(Err.Number, Err.Description, vbCritical, "Método: CR_HoldingUnica")
        CR_HoldingUnica = -1
        Resume Finaliza

    End Function

    '------------------------------------------------------------------------
    '   Altera o número do código de ativação para a empresa corrente
    '   Entrada: Número daChave(LicencaDeUso) de Ativação
    '   Saída  : - nenhuma -
    '
    '   Eventos- seta a propriedade CR_Retorno
    '   RET_OK ou RET_ERRO
    '
    '
    '------------------------------------------------------------------------
    Public Sub CR_AlteraChaveAtivacao(ByVal pChave As Integer)
        On Error GoTo CR_AlteraChaveAtivacao_Erro

        Dim bOk As Boolean
        Dim lSql As String = ""

        bOk = fConectado("Método: CR_AlteraChaveAtivacao")
        If Not bOk Then
            mRetorno = 2
            Exit Sub
        End If
        '---Monta o SQL de Alteração
        lSql = "UPDATE EMPRESA"
        lSql = lSql & " SET empNroLicenca=%" & pChave
        ' The row changed is the one whose code equals CR_CodEmpresa, so that property must be set
        ' before this call.
        lSql = lSql & " WHERE empCodEmpresa=$[" & mempCodEmpresa & "]"

        With oSql
            bOk = .CR_Traduz(lSql, False)
            If bOk Then
                mCnx.Execute(.CR_SQLGerado, , -1)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_AlteraChaveAtivacao", 0)
                mRetorno = 2
                Exit Sub
            End If
        End With
        '---Fim da alteração com sucesso
        mRetorno = 0

Finaliza:
        Exit Sub


CR_AlteraChaveAtivacao_Erro:
        oErr.CR_TrataErros(Err.Number, Err.Description, vbCritical, "Método: CR_AlteraChaveAtivacao")
        mRetorno = 2
        Resume Finaliza

    End Sub

    '------------------------------------------------------------------------------
    '   Recupera os dados da empresa
    '   Entrada: Código da Empresa ou do registro e do totalset
    '   Saída  : - nenhuma -
    '
    '   Eventos- seta a propriedade CR_Retorno
    '           - estados possíveis: RET_OK, RET_ERRO ou RET_NAOEXISTE
    '
    '------------------------------------------------------------------------------
    Public Sub CR_BuscaEmpresas()
        On Error GoTo CR_BuscaEmpresas_Erro

        Dim lSql As String = ""
        Dim bOk As Boolean

        '---Inicializações
        bOk = fConectado("Método: CR_BuscaEmpresas")
        If Not bOk Then
            mRetorno = 2
            Exit Sub
        End If
        ' Clears the previous cursor and count first, so a failed query leaves no stale rows for
        ' CR_LeProximo to continue.
        mDset = Nothing
        mNroRegs = 0
        '---Monta o SQL
        lSql = "SELECT E.* "
        lSql = lSql & " FROM EMPRESA E "
        ' With mTotalSet False, at most the row of the current CR_CodEmpresa is read. Ordering by
        ' code gives CR_LeProximo a fixed sequence in whole-table mode.
        If Not mTotalSet Then
            lSql = lSql & " WHERE E.empCodEmpresa=$[" & mempCodEmpresa & "]"
        End If
        lSql = lSql & " ORDER BY E.empCodEmpresa"
        '---Traduz o SQL
        With oSql
            bOk = .CR_Traduz(lSql, False)
            If bOk Then
                mDset = mCnx.Execute(.CR_SQLGerado, , 0)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_BuscaEmpresas", 0)
                mRetorno = 2
                Exit Sub
            End If
        End With
        '---Verifica se encontrou e move os atributos
        If mDset.EOF Then
            mRetorno = 1
            Exit Sub
        End If
        '---Move os atributos
        sMoveDados()

Finaliza:
        Exit Sub


CR_BuscaEmpresas_Erro:
        oErr.CR_TrataErros(Err.Number, Err.Description, vbCritical, "Método: CR_BuscaEmpresas")
        mRetorno = 2
        GoTo Finaliza

    End Sub

    '----------------------------------------------------------------
    '  Verifica se não existe cadastro
    '  Entrada: --- Nenhuma ---
    '  Saida  : Integer
    '         : -1 , erro no acesso ao BD 
    '         :  0 , Cadastro Vazio
    '         :  1 , Cadastro Preechido
    '  Uso: - instalação
    '----------------------------------------------------------------
    Public Function CR_CadastroVazio() As Short
        On Error GoTo CR_CadastroVazio_Erro

        Dim bOk As Boolean
        Dim lSql As String = ""
        Dim lDset As ADODB.Recordset
        '---Inicializações
        bOk = fConectado("Método: CR_CadastroVazio")
        If Not bOk Then
            Exit Function
        End If
        '---Monta o SQL
        lSql = "SELECT * FROM EMPRESA "
        With oSql
            bOk = .CR_Traduz(lSql, False)
            If bOk Then
                lDset = mCnx.Execute(.CR_SQLGerado, , 0)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_CadastroVazio", 0)
                CR_CadastroVazio = -1
                GoTo Finaliza
            End If
        End With

        ' Only the presence of at least one row matters; the fetched columns are never read.
        If lDset.EOF Then
            CR_CadastroVazio = 0
        Else
            CR_CadastroVazio = 1
        End If

Finaliza:
        lDset = Nothing
        Exit Function


CR_CadastroVazio_Erro:
        oErr.CR_ExibeErros(Err.Number, Err.Description, vbCritical, "Método: CR_CadastroVazio", 0)
        CR_CadastroVazio = -1
        Resume Finaliza
    End Function

    '-----------------------------------------------------------------------------
    '   Persistencia dos dados da empresa
    '   Entrada:
    '           - Modo de salvamento
    '   Saída   : - nenhuma -
    '
    '   Eventos- seta a propriedade CR_Retorno
    '           - estados possíveis: RET_OK ou RET_ERRO
    '
    '-----------------------------------------------------------------------------
    Public Sub CR_Salva(ByVal pModo As Short)
        On Error GoTo CR_Salva_Erro

        Dim bOk As Boolean
        Dim lSql As String = ""
        Dim lDset As ADODB.Recordset
        ' 1 selects INSERT and 0 selects UPDATE, decided below from pModo and from whether the
        ' code already exists.
        Dim lInsere As Short
        '---Inicializações
        bOk = fConectado("Método: CR_Salva")
        If Not bOk Then
            mRetorno = 2
            Exit Sub
        End If
        '---COMANDO DE BUSCA NA BASE - SOB CHAVE LOCAL EMPRESA
        lSql = "SELECT empCodEmpresa FROM EMPRESA"
        ' This existence check on the current CR_CodEmpresa decides which of the two statements
        ' may run.
        lSql = lSql & " WHERE empCodEmpresa=$[" & mempCodEmpresa & "]"
        With oSql
            bOk = .CR_Traduz(lSql, False)
            If bOk Then
                lDset = mCnx.Execute(.CR_SQLGerado, , 0)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_Salva", 0)
                mRetorno = 2
                GoTo Finaliza
            End If
        End With
        '---LEITURA DA TABELA COM SUCESSO
        If lDset.EOF Then
            '---VERIFICA SE É INCLUSAO
            If pModo = 1 Then
                '---FLAG DE INCLUSÃO
                lInsere = 1
                GoTo PreencheSql
            Else
                ' A pModo other than 1 asks for an update, which needs an existing row; without
                ' one, error 45 is shown and nothing is written.
                oErr.CR_ExibeErros(45, "", vbCritical, "Método: CR_Salva", 1)
                mRetorno = 2
                Exit Sub
            End If
        Else
            ' An existing row with pModo 1 is refused the same way, so a second row with the same
            ' code is never inserted.
            If pModo <> 1 Then
                '--FLAG DE ALTERAÇÃO
                lInsere = 0
            Else
                oErr.CR_ExibeErros(45, "", vbCritical, "Método: CR_Salva", 1)
                mRetorno = 2
                Exit Sub
            End If
        End If
PreencheSql:
        If lInsere = 1 Then
            '---Monta o SQL de Inserção
            lSql = "INSERT INTO EMPRESA "
            lSql = lSql & "(empCodEmpresa,empRazaoSocial,empNomeFantasia,"
            lSql = lSql & "empTipoEmpresa,empCodEmpresaMae,empNroLicenca,"
            lSql = lSql & "empNroEstacoes,empTipoLicenca) VALUES ("
            lSql = lSql & "$[" & mempCodEmpresa
            lSql = lSql & "],$[" & mempRazaoSocial
            lSql = lSql & "],$[" & mempNomeFantasia
            lSql = lSql & "],$[" & mempTipoEmpresa
            lSql = lSql & "],$[" & mempCodEmpresaMae
            ' A new company starts with empNroEstacoes and empTipoLicenca at 0, and its license
            ' number comes from CR_ChaveAtivacao.
            lSql = lSql & "],%" & mempChaveAtivacao & ",%0,%0)"
        Else
            'Campos para Atualização
            lSql = "UPDATE EMPRESA "
            lSql = lSql & " SET empRazaoSocial=$[" & mempRazaoSocial
            lSql = lSql & "],empNomeFantasia=$[" & mempNomeFantasia
            lSql = lSql & "],empTipoEmpresa=$[" & mempTipoEmpresa
            lSql = lSql & "],empCodEmpresaMae=$[" & mempCodEmpresaMae
            lSql = lSql & "],empNroLicenca=%" & mempChaveAtivacao
            ' The update rewrites every attribute except the code from the current fields. Load
            ' the record first, for example with CR_BuscaEmpresas, before changing a single
            ' property.
            lSql = lSql & " WHERE empCodEmpresa=$[" & mempCodEmpresa & "]"
        End If
        With oSql
            bOk = .CR_Traduz(lSql, False)
            If bOk Then
                mCnx.Execute(.CR_SQLGerado, , -1)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_Salva", 0)
                mRetorno = 2
                Exit Sub
            End If
        End With
        '---Fim da atualização com sucesso
        bOk = fSetEmpDescritor(mempCodEmpresa)
        mRetorno = 0

Finaliza:
        lDset = Nothing
        Exit Sub


CR_Salva_Erro:
        oErr.CR_ExibeErros(Err.Number, Err.Description, vbCritical, "Método: CR_Salva", 0)
        mRetorno = 2
        Resume Finaliza
        Resume

    End Sub

    '-----------------------------------------------------------------------------------------
    '   Busca logotipo da empresa
    '   Entrada: - nenhuma - (usa o código da empresa corrente)
    '   Saída   : Caminho do arquivo com o Logotipo da Empresa
    '
    '   Gera um arquivo bitmap no disco
    '
    '-----------------------------------------------------------------------------------------
    Public Function CR_BuscaLogotipo() As String
        On Error GoTo CR_BuscaLogotipo_Erro

        Dim lDset As ADODB.Recordset, lArqTmp As String
        Dim lNroArq As Short, lBuffer() As Byte
        Dim lSql As String = "", bOK As Boolean
        '---Zera a variavel de retorno
        lNroArq = -1
        lArqTmp = ""
        CR_BuscaLogotipo = ""
        '---Faz a conexão com o banco
        If Not fConectado("Método: CR_BuscaLogotipo") Then
            GoTo Finaliza
        End If

        ' The company code and the temporary folder are both required because together they form
        ' the output file name.
        If mempCodEmpresa = "" Then
            oErr.CR_ExibeErros(557, "", vbCritical, "Método: CR_BuscaLogotipo", 1)
            GoTo Finaliza
        End If
        If Trim(mTmpPath) = "" Then
            oErr.CR_ExibeErros(1036, "", vbCritical, "Método: CR_BuscaLogotipo", 1)
            GoTo Finaliza
        End If
        '---Acerta a estrutura do path para o arquivo
        If Right(mTmpPath, 1) <> "\" Then
            ' Example: the folder "C:\Tmp" becomes "C:\Tmp\", and with station 2 and code "001"
            ' the file below becomes "C:\Tmp\L2001.tmp".
            mTmpPath += "\"
        End If
        '---Construção do SQL
        lSql = "SELECT * FROM EMPRESA_LOGOTIPO"
        lSql = lSql & " WHERE CodEmpresa= $[" & mempCodEmpresa & "]"
        '---Traduz o SQL
        With oSql
            bOK = .CR_Traduz(lSql, False)
            If bOK Then
                lDset = mCnx.Execute(.CR_SQLGerado, , 1)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: CR_BuscaLogotipo", 1)
                GoTo Finaliza
            End If
        End With
        '---Retorno do SELECT
        If lDset.EOF Then
            CR_BuscaLogotipo = ""
            GoTo Finaliza
        End If
        '---Arquivo foi encontrado
        lBuffer = lDset("Imagem").Value
        '---Monta o path temporário
        lArqTmp = mTmpPath & "L" & mNroEstacao & mempCodEmpresa & ".tmp"
        '---Delete o arquivo se existir
        If Dir(lArqTmp) <> "" Then
            Kill(lArqTmp)
        End If
        '---Tenta abrir o arquivo da foto
        lNroArq = FreeFile()
        FileOpen(lNroArq, lArqTmp, OpenMode.Binary, OpenAccess.Write)
        ' With ArrayIsDynamic False, no array descriptor is written, so the file holds only the
        ' image bytes.
        FilePut(lNroArq, lBuffer, -1, False, False)
        FileClose(lNroArq)
        ' Marks the handle as closed so Finaliza does not close it again; if an error stops the
        ' write earlier, Finaliza closes it instead.
        lNroArq = -1
        CR_BuscaLogotipo = lArqTmp

Finaliza:
        ' Every failure path reaches here with the result still set to the empty string.
        If lNroArq <> -1 Then
            FileClose(lNroArq)
        End If
        lDset = Nothing
        Exit Function


CR_BuscaLogotipo_Erro:
        oErr.CR_ExibeErros(Err.Number, Err.Description, vbCritical, "Método: CR_BuscaLogotipo", 0)
        CR_BuscaLogotipo = ""
        Resume Finaliza

    End Function

    '-----------------------------------------------------------------------------------------
    '                        Metodo CR_InsereLogotipo
    '   Entradas: 
    '           pNomeArq       = Nome do Arquivo BitMap a ser inserido na Tabela
    '   Saída   : Fará a inserção de novo Logotipo ou a alteração de alguma existente
    '
    '
    '-----------------------------------------------------------------------------------------
    Public Function CR_InsereLogotipo(ByVal pNomeArq As String) As Boolean
        ' This function has no On Error handler: only the file read is guarded, and errors raised
        ' by the ADO calls reach the caller.
        Dim lCmd As ADODB.Command
        Dim lPrmCodEmpresa As ADODB.Parameter, lPrmImagem As ADODB.Parameter
        Dim lImagem() As Byte, lTamImg As Integer
        '---Inicializações
        CR_InsereLogotipo = False
        '---Faz a conexão com o banco
        If Not fConectado("Método: CR_InsereLogotipo") Then
            GoTo Finaliza
        End If
        If mempCodEmpresa = "" Then
            oErr.CR_ExibeErros(557, "", vbCritical, "Método: CR_InsereLogotipo", 1)
            GoTo Finaliza
        End If
        '---Busca o tamanho da imagem já que gerou com sucesso
        If pNomeArq <> "" Then
            '---Verifica Tamanho
            Try
                ' The file is read whole; if the read fails, the error is shown and the function
                ' returns False.
                lImagem = My.Computer.FileSystem.ReadAllBytes(pNomeArq)
                lTamImg = lImagem.Length
            Catch
                oErr.CR_ExibeErros(Err.Number, Err.Description, vbCritical, "Método: CR_InsereLogotipo", 0)
                GoTo Finaliza
            End Try
            ' An image larger than 64000 bytes is refused with error 834, and the function returns
            ' False without touching the table.
            If lTamImg > 64000 Then
                oErr.CR_ExibeErros(834, "", vbCritical, "Método: CR_InsereLogotipo", 1)
            Else
                VBLibrary.VB6Methods.DoEvents6()
                lCmd = New ADODB.Command
                '---Removendo a foto antes de inserir
                lCmd.CommandText = "DELETE FROM EMPRESA_LOGOTIPO WHERE CodEmpresa= '" & Replace(mempCodEmpresa, "'", "''") & "'"
                lCmd.ActiveConnection = mCnx
                lCmd.Execute(, , -1)
                '---Inserindo a foto
                lCmd.CommandText = "INSERT INTO EMPRESA_LOGOTIPO (CodEmpresa,Imagem) VALUES(?,?)"
                lCmd.CommandType = ADODB.CommandTypeEnum.adCmdText
                lPrmCodEmpresa = lCmd.CreateParameter("Empresa", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3)
                lPrmCodEmpresa.Value = mempCodEmpresa
                lCmd.Parameters.Append(lPrmCodEmpresa)
                '---
                lPrmImagem = lCmd.CreateParameter("Logo", ADODB.DataTypeEnum.adLongVarBinary, ADODB.ParameterDirectionEnum.adParamInput, lTamImg + 100)
                lPrmImagem.AppendChunk(lImagem)
                lCmd.Parameters.Append(lPrmImagem)
                '--Execução da foto
                lCmd.Execute(, , -1)
                '---Grava status de Sucesso
                CR_InsereLogotipo = True
            End If
        End If

' An empty pNomeArq or an oversized image also arrives here, with the result still False.
Finaliza:
        lPrmCodEmpresa = Nothing
        lPrmImagem = Nothing

    End Function

    '+--------------------------------------------------------------------------
    '| Métodos Privados 
    '+--------------------------------------------------------------------------

    '--------------------------------------------------------------------------
    '   Move os dados da class
    '--------------------------------------------------------------------------
    Private Sub sMoveDados()
        On Error GoTo sMoveDados_Erro

        '---Torna o mRetorno invalido
        If mDset Is Nothing Then
            mRetorno = 1
            Exit Sub
        End If

        If mDset.EOF Then
            mRetorno = 1
            Exit Sub
        End If

        '---Carrega os atributos
        mempCodEmpresa = IIf(IsDBNull(mDset("EmpCodEmpresa").Value), "", mDset("EmpCodEmpresa").Value)
        mempRazaoSocial = IIf(IsDBNull(mDset("empRazaoSocial").Value), "", mDset("empRazaoSocial").Value)
        mempNomeFantasia = IIf(IsDBNull(mDset("empNomeFantasia").Value), "", mDset("empNomeFantasia").Value)
        mempTipoEmpresa = IIf(IsDBNull(mDset("empTipoEmpresa").Value), "", mDset("empTipoEmpresa").Value)
        mempCodEmpresaMae = IIf(IsDBNull(mDset("empCodEmpresaMae").Value), "", mDset("empCodEmpresaMae").Value)
        mempChaveAtivacao = IIf(IsDBNull(mDset("empNroLicenca").Value), 0, mDset("empNroLicenca").Value)
        ' The count grows only when a row was actually copied.
        mNroRegs = mNroRegs + 1

        mRetorno = 0
Finaliza:
        Exit Sub


sMoveDados_Erro:
        oErr.CR_ExibeErros(Err.Number, Err.Description, vbCritical, "Método: MoveDados", 0)
        mRetorno = 2
        GoTo Finaliza

    End Sub
    '--------------------------------------------------------------------------
    '   Seta Descritor de empresa
    '--------------------------------------------------------------------------
    Public Function CR_GeraDescritor(ByVal pCodEmp As String) As Boolean
        ' Public entry to the same descriptor rebuild that CR_Salva runs, for any company code and
        ' not only the current one.
        CR_GeraDescritor = fSetEmpDescritor(pCodEmp)
    End Function

    Private Function fSetEmpDescritor(ByVal pCodEmp As String) As Boolean
        On Error GoTo fSetEmpDescritor_Erro

        Dim lSql As String = "SELECT * FROM PARAMETRO_INSTALACAO "
        Dim lDset As ADODB.Recordset
        Dim lSeq As Short
        ' Indexes run from 0 to 13, and slots 1 to 13 follow parInsNroSequencial. A slot that no
        ' parameter row fills stays Nothing and is concatenated as empty text.
        Dim lCodEmp(CT_NROCODEMP) As String  'Acrescentar novos codigos de empresa neste vetor

        fSetEmpDescritor = False
        lSql = lSql & " ORDER BY parInsNroSequencial"
        With oSql
            If .CR_Traduz(lSql, False) Then
                lDset = mCnx.Execute(.CR_SQLGerado, , 0)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: fSetEmpDescritor", 0)
                GoTo Finaliza
            End If
        End With

        ' If the parameter table is empty, every slot gets the shared code "000".
        If lDset.EOF Then  'Se não tiver Parametros usa o código padrão "000"
            For lSeq = 1 To CT_NROCODEMP
                lCodEmp(lSeq) = "000"
            Next
        Else
            Do While Not lDset.EOF
                ' Rows come in ascending sequence, so once one exceeds 13, all the remaining rows
                ' do too and the loop can stop.
                lSeq = lDset("parInsNroSequencial").Value
                If lSeq > CT_NROCODEMP Then
                    Exit Do
                End If
                ' Parameter content "1" stores the shared code "000", and any other content stores
                ' pCodEmp. Example: sequence 1 with "1" and sequence 2 with "0" for pCodEmp "005"
                ' give slot 1 = "000" and slot 2 = "005".
                If Trim(lDset("parInsConteudoParam").Value) = "1" Then
                    lCodEmp(lSeq) = "000"
                Else
                    lCodEmp(lSeq) = pCodEmp  'codigo da empresa 
                End If
                lDset.MoveNext()
                VBLibrary.VB6Methods.DoEvents6()
            Loop
        End If

        lSql = "SELECT * FROM EMPRESA_DESCRITOR"
        lSql = lSql & " WHERE dcrCodEmpresa =$[" & pCodEmp & "]"
        With oSql
            If .CR_Traduz(lSql, False) Then
                lDset = mCnx.Execute(.CR_SQLGerado, , 0)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: fSetEmpDescritor", 0)
                GoTo Finaliza
            End If
        End With

        ' The descriptor row is keyed by pCodEmp: it is inserted when absent and otherwise updated
        ' with the same slot values.
        If lDset.EOF Then  'Se não Existir cria, caso contrario atualiza
            lSql = "INSERT INTO EMPRESA_DESCRITOR("
            lSql = lSql & "dcrCodEmpresa,"
            lSql = lSql & "dcrCodEmpLotac,"
            lSql = lSql & "dcrCodEmpCCusto,"
            lSql = lSql & "dcrCodEmpCargo,"
            lSql = lSql & "dcrCodEmpTabSal,"
            lSql = lSql & "dcrCodEmpCurso,"
            lSql = lSql & "dcrCodEmpPrest,"
            lSql = lSql & "dcrCodEmpPlnContbl,"
            lSql = lSql & "dcrCodEmpRubrica,"
            lSql = lSql & "dcrCodEmpTpFolha,"
            lSql = lSql & "dcrCodEmpHorar,"
            lSql = lSql & "dcrCodEmpBenef,"
            lSql = lSql & "dcrCodEmpEquip,"
            lSql = lSql & "dcrCodEmpExMed)"
            lSql = lSql & " VALUES ("
            lSql = lSql & "$[" & pCodEmp
            lSql = lSql & "],$[" & lCodEmp(1)
            lSql = lSql & "],$[" & lCodEmp(2)
            lSql = lSql & "],$[" & lCodEmp(3)
            lSql = lSql & "],$[" & lCodEmp(3)
            lSql = lSql & "],$[" & lCodEmp(4)
            lSql = lSql & "],$[" & lCodEmp(5)
            lSql = lSql & "],$[" & lCodEmp(6)
            lSql = lSql & "],$[" & lCodEmp(7)
            lSql = lSql & "],$[" & lCodEmp(8)
            lSql = lSql & "],$[" & lCodEmp(9)
            lSql = lSql & "],$[" & lCodEmp(10)
            lSql = lSql & "],$[" & lCodEmp(12)
            lSql = lSql & "],$[" & lCodEmp(13) & "])"
        Else
            lSql = "UPDATE EMPRESA_DESCRITOR SET "
            lSql = lSql & "dcrCodEmpLotac =$[" & lCodEmp(1)
            lSql = lSql & "],dcrCodEmpCCusto =$[" & lCodEmp(2)
            lSql = lSql & "],dcrCodEmpCargo =$[" & lCodEmp(3)
            lSql = lSql & "],dcrCodEmpTabSal =$[" & lCodEmp(3)
            lSql = lSql & "],dcrCodEmpCurso =$[" & lCodEmp(4)
            lSql = lSql & "],dcrCodEmpPrest =$[" & lCodEmp(5)
            lSql = lSql & "],dcrCodEmpPlnContbl =$[" & lCodEmp(6)
            lSql = lSql & "],dcrCodEmpRubrica =$[" & lCodEmp(7)
            lSql = lSql & "],dcrCodEmpTpFolha =$[" & lCodEmp(8)
            lSql = lSql & "],dcrCodEmpHorar =$[" & lCodEmp(9)
            lSql = lSql & "],dcrCodEmpBenef =$[" & lCodEmp(10)
            lSql = lSql & "],dcrCodEmpEquip =$[" & lCodEmp(12)
            lSql = lSql & "],dcrCodEmpExMed =$[" & lCodEmp(13)
            lSql = lSql & "] WHERE "
            lSql = lSql & " dcrCodEmpresa =$[" & pCodEmp & "]"
        End If

        With oSql
            If .CR_Traduz(lSql, False) Then
                mCnx.Execute(.CR_SQLGerado, , -1)
            Else
                oErr.CR_ExibeErros(1019, .CR_MsgErro & vbCrLf & .CR_SQLGerado, vbCritical, "Método: fSetEmpDescritor", 0)
                GoTo Finaliza
            End If
        End With


        ' True is returned only after the final insert or update has run.
        fSetEmpDescritor = True

Finaliza:
        lDset = Nothing
        Exit Function


fSetEmpDescritor_Erro:
        oErr.CR_ExibeErros(Err.Number, Err.Description, vbCritical, "Método: fSetEmpDescritor", 0)
        ' Any runtime error is shown and the function returns False.
        Resume Finaliza
    End Function

    '--------------------------------------------------------------------------
    '   Verifica se está conectado e se esta instanciada a conexão com a base
    '--------------------------------------------------------------------------
    Private Function fConectado(ByVal pOnde As String) As Boolean
        ' Both preconditions are checked, each with its own error message, and the message names
        ' the calling method through pOnde.
        fConectado = False
        If mCnx Is Nothing Then
            oErr.CR_ExibeErros(1002, "", vbCritical, pOnde, 1)
            Exit Function
        End If
        If mTipoBanco = -1 Then
            oErr.CR_ExibeErros(1020, "", vbCritical, pOnde, 1)
            Exit Function
        End If
        fConectado = True
    End Function
    '--------------------------------------------------------------------------
    '   Busca o próximo registro através de um MoveNext
    '--------------------------------------------------------------------------
    Public Sub CR_LeProximo()
        '---Verifica se está em um erro anterior

        On Error Resume Next
        If mDset Is Nothing Then
            mRetorno = 1
            Exit Sub
        End If
        ' Errors are ignored here; past the last row the status becomes 1 and the fields keep the
        ' values of the last row.
        mDset.MoveNext()
        If mDset.EOF Then
            mRetorno = 1
        Else
            Call sMoveDados()
        End If

    End Sub

    '+--------------------------------------------------------------------------
    '| Inicializa e Finaliza o ambiente
    '+--------------------------------------------------------------------------
    Private Sub Class_Initialize_VB6()
        On Error Resume Next
        VisualBasic6_Support.EnsureVB6LibraryInitialization()
        '---Montagem de objetos da class
        oLib = New CRLib80.CRBiblioteca
        oErr = New CRErro80.CRGerenciadorDeErros
        oSql = New CRSql80.CRSql
        ' Marks the database class as unset, so CR_BDClasse must be assigned before fConectado
        ' allows any query.
        mTipoBanco = -1
    End Sub
    Private Sub Class_Terminate_VB6()
        On Error Resume Next
        Dim lArqTmp As String
        '---apaga o arquivo da foto caso exista
        lArqTmp = mTmpPath & "L" & mNroEstacao & "*.tmp"
        If Dir(lArqTmp) <> "" Then
            Kill(lArqTmp)
        End If
    End Sub


    Public Sub New()
        MyBase.New()
        ' Construction runs the initialization that creates the helper objects and resets the
        ' database class.
        Class_Initialize_VB6()
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Disposal always runs the temporary-file cleanup, whatever the value of disposing.
        Class_Terminate_VB6()
    End Sub
End Class
'+-----------------------------------------------------------------------+
'| FIM DA CLASSE CRGerenciadorEmpresas
'+-----------------------------------------------------------------------+
